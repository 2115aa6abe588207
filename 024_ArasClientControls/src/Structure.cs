/*
 * A WinForms control that lays out and paints a tree of StructureItem nodes, and handles keyboard
 * navigation, clicks, context menus and in-place label editing. It passes user actions on to a
 * StructureContainer. Trees come from Load, which hands a URL or inline text to XMLLoader, or are
 * built with SetRootItem and the Add helpers; OnLoad can also load the text held in XMLdoc. Each
 * paint draws the last entry of prunes, or root if prunes is empty: it sizes the scroll area from
 * that node, places it by layout and paints it. Editing shares edited_item and the hidden TextBox
 * tf among BeginEdit, SubmitEdit, UndoEdit and TurnEditOff, which report to
 * container.StructureNameEdit.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using Aras.Net;

namespace Aras.Client.Controls
{
    [Serializable]
    public class Structure : System.Windows.Forms.UserControl
    {

        /// <summary>
        /// The layout field holds one of these codes: 0–5 are horizontal and 6–11 vertical.
        /// GetRootLocation places each "A" code exactly like its plain partner, e.g. LAYOUT_HALEFT
        /// (3) like LAYOUT_HLEFT (0).
        /// </summary>
        internal const int LAYOUT_HLEFT = 0;
        internal const int LAYOUT_HCENTER = 1;
        internal const int LAYOUT_HRIGHT = 2;
		internal const int LAYOUT_HALEFT = 3;
		internal const int LAYOUT_HACENTER = 4;
		internal const int LAYOUT_HARIGHT = 5;
        internal const int LAYOUT_VTOP = 6;
        internal const int LAYOUT_VCENTER = 7;
		internal const int LAYOUT_VBOTTOM = 8;
		internal const int LAYOUT_VATOP = 9;
		internal const int LAYOUT_VACENTER = 10;
		internal const int LAYOUT_VABOTTOM = 11;

        internal ItemProperties def_itemproperties;
        /// <summary>
        /// Supplies hmargin and vmargin, which SetPreferredSize and GetRootLocation use.
        /// </summary>
        internal StructureProperties properties = new StructureProperties();
        internal Link def_link = new Link();
        /// <summary>
        /// Any value outside 0–11 falls to the default branch of GetRootLocation, which puts the
        /// root at the top-left margins.
        /// </summary>
        internal int layout = LAYOUT_HCENTER;
        internal StructureItem root;
        internal StructureItem edited_item;
        private StructureItem _selected_item;
        internal StructureItem selected_item
        {
            // Setting null also cancels a pending scroll request, so the next paint does not try
            // to scroll to a missing item.
            set
            {
                if (value == null)
                {
                    this.scroll_to_selected_item = false;
                }
                this._selected_item = value;
            }
            get
            {
                return this._selected_item;
            }
        }
        /// <summary>
        /// Read and reset by DrawStructure on the next paint, which scrolls the selected item into
        /// view first.
        /// </summary>
        internal bool scroll_to_selected_item = false;

        /// <summary>
        /// When not empty, its last element replaces root as the node painted and hit-tested by
        /// OnClick and DrawStructure.
        /// </summary>
        internal List<StructureItem> prunes = new List<StructureItem>();
        /// <summary>
        /// Image cache keyed by image name, or by an id registered through AddImage.
        /// </summary>
        private Dictionary<string, Image> images = new Dictionary<string, Image>();
        internal ContextMenuStrip popupMenu;
        internal StructureContainer container;
        /// <summary>
        /// When set, OnLoad loads this text, and Clear keeps prunes and images.
        /// </summary>
        internal string XMLdoc;
        /// <summary>
        /// One shared TextBox used for in-place label editing; it stays hidden until an item is
        /// edited.
        /// </summary>
        internal TextBox tf;

        /// <summary>
        /// Size of the scrollable canvas, as last computed by SetPreferredSize.
        /// </summary>
        private Size fullSize = new Size(100, 100);
        /// <summary>
        /// Set true after a committed edit and false after each paint.
        /// </summary>
        internal bool recalculateSize = true;
        /// <summary>
        /// Win32 message numbers that WndProc checks only while a label is being edited; 522 is the
        /// mouse-wheel message.
        /// </summary>
        private const int WM_HSCROLL = 0x0114;
        private const int WM_VSCROLL = 0x0115;
        private const int MOUSEWHEEL = 522;

        /// <summary>
        /// Routes the edit box's key presses and focus loss to an editListener, which commits or
        /// undoes the edit.
        /// </summary>
        public Structure(StructureContainer container) : base()
        {
            this.container = container;
            this.Dock = DockStyle.Fill;
            this.BackColor = Color.White;

            tf = new TextBox();
            tf.Visible = false;
            editListener e = new editListener(this, this);
            tf.KeyDown += new KeyEventHandler(e.keyPressed);
            tf.LostFocus += new EventHandler(e.focusLost);
            Controls.Add(tf);

            popupMenu = new ContextMenuStrip();
        }
        /// <summary>
        /// Turns on double-buffered user painting and hides the control until OnLoad.
        /// SetPreferredSize reads Parent.Size, so the control must already have a parent here.
        /// </summary>
        internal void Init()
        {
            this.SetStyle(ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer, true);
            this.Visible = false;

            SetPreferredSize(ref fullSize);
        }
        /// <summary>
        /// Drops the tree and the selection. An open edit is closed first so that tf is hidden.
        /// </summary>
        internal void Clear()
        {
            root = null;
            if (this.edited_item != null)
            {
                TurnEditOff();
            }
            this.selected_item = null;
            this.edited_item = null;
            if (this.XMLdoc == null) //script defined in parent tab item's onSelect
            {
                prunes = new List<StructureItem>();
                images = new Dictionary<string, Image>();
            }
        }

        /// <summary>
        /// Disposes the base first, then clears; Clear still calls TurnEditOff on tf if an edit is
        /// open.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            Clear();
        }

        /// <summary>
        /// Null or blank input only clears the tree. A prefix "javascript:" in any letter case
        /// marks the rest as inline text: "JavaScript: &lt;x/&gt;" is loaded as "&lt;x/&gt;"
        /// through a StringReader. Any other string goes to XMLLoader as a location.
        /// </summary>
        internal void Load(string url)
        {
            const string JS_PROTOCOL = "javascript:";
            Clear();
            if (url == null || url.Trim().Length == 0)
                return;
            if (url.ToLower(CultureInfo.InvariantCulture).StartsWith(JS_PROTOCOL))
            {
                url = url.Substring(JS_PROTOCOL.Length).Trim();
                using (StringReader s = new StringReader(url))
                    (new XMLLoader(this)).Load(s);
            }
            else
                (new XMLLoader(this)).Load(url);
        }

        /// <summary>
        /// With no root, this returns "&lt;structure&gt;" followed by "\n&lt;/structure&gt;".
        /// </summary>
        internal string GetStructure()
        {
            String items = (root == null) ? "" : root.GetXML();
            return "<structure>" + items + "\n</structure>";
        }
        /// <summary>
        /// Notifies the container first, then loads XMLdoc, then shows the control that Init hid.
        /// </summary>
        internal void OnLoad()
        {
            if (container != null)
                container.StructureLoad();
            if (this.XMLdoc != null)
                (new XMLLoader(this)).Load(this.XMLdoc);
            this.Visible = true;
        }

        protected override void OnPaint(PaintEventArgs g)
        {
            base.OnPaint(g);
            if (g != null)
            {
                Graphics gr = g.Graphics;
                gr.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                DrawStructure(gr);
            }
        }
        protected override bool IsInputKey(Keys keyData)
        {
            // Arrow, Home, End, Next (page down) and Prior (page up) count as input keys only
            // while an item is selected and Alt is up, so that they reach OnKeyDown instead of
            // moving focus.
            if (selected_item != null && (keyData & Keys.Alt) == 0)
            {
                switch (keyData & Keys.KeyCode)
                {
                    case Keys.Left:
                    case Keys.Right:
                    case Keys.Up:
                    case Keys.Down:
                    case Keys.Home:
                    case Keys.End:
                    case Keys.Next:
                    case Keys.Prior:
                        return true;
                }
            }
            return base.IsInputKey(keyData);
        }
        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // The page keys scroll by one client height even when nothing is selected; Next passes
            // true, which moves the view down.
            if (e.KeyCode == Keys.Prior || e.KeyCode == Keys.Next)
            {
                ScrollStructure(e.KeyCode == Keys.Next);
                return;
            }
			StructureItem item = selected_item;
            if (item == null)
                return;
            if (e.KeyCode == Keys.Home)
            {
                // Home selects root, even when a pruned node is the one drawn.
                root.SetSelected(true);
                return;
            }
			else if (e.KeyCode == Keys.End)
            {
                // Follows the last child of each opened node down to the bottommost visible item.
                StructureItem last_item = root;
                while (last_item.IsOpened() && last_item.i_last_child != null)
                {
                    last_item = last_item.i_last_child;
                }
                last_item.SetSelected(true);
                return;
            }
            else if (e.KeyCode == Keys.Left)
            {
                // Left collapses an opened item; otherwise it moves the selection to the parent.
                if (item.IsOpened())
                    item.Collapse(false);
                else if (item.i_parent != null)
                    item.i_parent.SetSelected(true);
            }
            else if (e.KeyCode == Keys.Right)
            {
                // Right expands a closed item that has children, or enters the first child of an
                // opened one. Leaves do nothing.
                if (item.i_child != null)
                {
                    if (!item.IsOpened())
                        item.Expand(false);
                    else
                        item.i_child.SetSelected(true);
                }
            }
            else if (e.KeyCode == Keys.Up)
            {
                // Up goes to the deepest visible last descendant of the previous sibling, else to
                // the parent. The root without a previous sibling stays selected.
                StructureItem nextItem = item;
                if (item.i_prev != null)
                {
                    nextItem = item.i_prev;
                    while (nextItem.IsOpened() && nextItem.i_last_child != null)
                        nextItem = nextItem.i_last_child;
                }
                else if (nextItem.i_parent != null)
                    nextItem = nextItem.i_parent;
                nextItem.SetSelected(true);
            }
            else if (e.KeyCode == Keys.Down)
            {
                // Down tries the first child of an opened item, then the next sibling, then the
                // next sibling of the nearest ancestor that has one. On the last visible item
                // nothing is found and the selection stays.
                StructureItem nextItem = item;
                if (item.IsOpened() && item.i_child != null)
                    nextItem = item.i_child;
                else if (item.i_next != null)
                    nextItem = item.i_next;
                else
                {
                    bool found = false;
                    while (nextItem.i_parent != null)
                    {
                        nextItem = nextItem.i_parent;
                        if (nextItem.i_next != null)
                        {
                            nextItem = nextItem.i_next;
                            found = true;
                            break;
                        }
                    }
                    if (!found)
                        nextItem = item;
                }
                nextItem.SetSelected(true);
            }
            else if (this.container.editable && 
				e.KeyCode == Keys.F2)
            {
                // F2 starts label editing only when the container reports editable.
                item.EditLabel();
            }
		}

        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);
            // Casts Parent to ScrollableControl, so the parent must be one.
            if (((ScrollableControl)Parent).Focused)
                ((ScrollableControl)Parent).Focus();
        }

        /// <summary>
        /// Right double-clicks are ignored.
        /// </summary>
        protected override void OnDoubleClick(EventArgs e)
        {
            base.OnDoubleClick(e);
            MouseEventArgs m = GetMouseEventArgs(e);
            if (container != null && m.Button != MouseButtons.Right)
            {
                if (((ScrollableControl)Parent).Focused == false)
                    ((ScrollableControl)Parent).Focus();
                // AutoScrollPosition is zero or negative, so subtracting it turns a view point
                // into a content point: a click at (10,10) scrolled to (0,-200) becomes (10,210).
                Point p = new Point(m.X - this.AutoScrollPosition.X, m.Y - this.AutoScrollPosition.Y);
                // The container hears of the double-click only if some node in the selected item's
                // subtree accepts the point and the point is not the item's open toggle.
                if (selected_item != null && 
					Check1(selected_item, p) && 
					!selected_item.IsOpenPoint(ref p))
                {
                    container.StructureDoubleClick(selected_item);
                }
            }
        }
        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            // Hit-testing starts at the node being drawn, pruned or root; with no tree the click
            // is ignored.
            StructureItem r = (prunes.Count > 0) ? prunes[prunes.Count-1] : root;
            if (r == null)
                return;
            MouseEventArgs m = GetMouseEventArgs(e);
            Point p = new Point(m.X - this.AutoScrollPosition.X, m.Y - this.AutoScrollPosition.Y);

            // A click that no visible node handles commits an open edit before the container sees
            // it.
            if (!Check1(r, p) && edited_item != null)
            {
                SubmitEdit();
            }

            if (container != null)
            {
                if (((ScrollableControl)Parent).Focused == false)
                    ((ScrollableControl)Parent).Focus();
                container.StructureClick(p);
            }
        }
        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);

            // On right-button release, the popup menu opens at the point in view coordinates.
            if (e.Button == MouseButtons.Right)
                ShowPopupMenu(new Point(e.X, e.Y));
        }
        internal void OnOpenItem(StructureItem structureItem)
        {
            if (container != null)
                container.StructureOpenItem(structureItem);
        }
        private Size GetPreferredSize()
        {
            return fullSize;
        }
        /// <summary>
        /// Adds the margins on both sides, then grows to at least the parent size minus 20 so that
        /// small trees fill the view. E.g. a 300x150 tree with margins 10 in a 800x600 parent
        /// becomes 320x170, then 780x580. The result also goes back through the ref argument and
        /// into AutoScrollMinSize.
        /// </summary>
        private void SetPreferredSize(ref Size size)
        {
            size.Width += properties.hmargin * 2;
            size.Height += properties.vmargin * 2;
            Size clientSize = Parent.Size;
            int d = 20; //const of scrollbar width
            size.Width = Math.Max(size.Width, clientSize.Width - d);
            size.Height = Math.Max(size.Height, clientSize.Height - d);
			fullSize = size;
			this.AutoScrollMinSize = size;
        }
        /// <summary>
        /// For centred layouts the root moves by half the gap between maxWidth (or maxHeight) and
        /// its own size; for right or bottom layouts it moves by the whole gap. E.g. maxWidth 400
        /// and width 100 give x = hmargin + 150 when centred, or hmargin + 300 when right-aligned.
        /// </summary>
        private Point GetRootLocation(StructureItem r)
        {
			Point p = Point.Empty;
            switch (layout)
            {
				case LAYOUT_HLEFT:
				case LAYOUT_HALEFT:
					p = new Point(
						properties.hmargin,
						properties.vmargin);
					break;
				case LAYOUT_HCENTER:
				case LAYOUT_HACENTER:
					{
						int w = (r.maxWidth - r.size.Width) / 2;
						p = new Point(
							properties.hmargin + w,
							properties.vmargin);
					}
					break;
				case LAYOUT_HRIGHT:
				case LAYOUT_HARIGHT:
					{
						int w = r.maxWidth - r.size.Width;
						p = new Point(
							properties.hmargin + w,
							properties.vmargin);
					}
					break;
				case LAYOUT_VTOP:
				case LAYOUT_VATOP:
					p = new Point(
						properties.hmargin,
						properties.vmargin);
					break;
				case LAYOUT_VCENTER:
				case LAYOUT_VACENTER:
					{
						int v = (r.maxHeight - r.size.Height) / 2;
						p = new Point(
							properties.hmargin,
							properties.vmargin + v);
					}
					break;
				case LAYOUT_VBOTTOM:
				case LAYOUT_VABOTTOM:
					{
						int v = r.maxHeight - r.size.Height;
						p = new Point(
							properties.hmargin,
							properties.vmargin + v);
					}
					break;
				default:
					p = new Point(properties.hmargin, properties.vmargin);
					break;
            }
            return p;
        }
        private void DrawStructure(Graphics g)
        {
            StructureItem r = (prunes.Count > 0) ? prunes[prunes.Count - 1] : root;
            if (r == null)
                return;
            // A pending scroll is handled before sizing and painting, so the tree is drawn at the
            // new scroll position.
            if (this.scroll_to_selected_item)
            {
                MakeItemVisible(this.selected_item);
                this.scroll_to_selected_item = false;
            }

            Size size = r.GetSize();
            SetPreferredSize(ref size);
            Size fullSize = GetPreferredSize();
            // Both hatch colours are BackColor, so the canvas gets a solid fill over the whole
            // scroll area.
            using (System.Drawing.Drawing2D.HatchBrush brush = new System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.Plaid, this.BackColor, this.BackColor))
            {
                g.FillRectangle(brush, 0, 0, fullSize.Width, fullSize.Height);
            }
            // The root is placed before PaintAll.
            r.SetLocation(GetRootLocation(r));
            r.PaintAll(g);
            this.recalculateSize = false;
        }
        /// <summary>
        /// Clears the old tree and selection before creating the new root.
        /// </summary>
        internal StructureItem SetRootItem(string label)
        {
            Clear();
            root = new StructureItem(this, label);
            return root;
        }
        /// <summary>
        /// The static helpers return null when the anchor item is null.
        /// </summary>
        internal static StructureItem AddNextItem(StructureItem prev, string label)
        {
            if (prev != null)
            {
                return prev.AddNextItem(label);
            }
            return null;
        }
        internal static StructureItem AddChildItem(StructureItem parent, string label)
        {
            if (parent != null)
            {
                return parent.AddChildItem(label);
            }
            return null;
        }
        internal StructureItem GetItem(string id)
        {
            if (root != null)
            {
                return root.GetItem(id);
            }
            return null;
        }


        internal Image LoadImage(string imageName)
        {
            if (String.IsNullOrEmpty(imageName))
                return null;
            Image img;
            if (!images.TryGetValue(imageName, out img))
			{
                if (imageName.StartsWith("http://", StringComparison.OrdinalIgnoreCase))
                {
                    Uri imageUri = new Uri(imageName);
                    img = container.GetImage(imageUri);
                }
                else
                {
                    img = container.GetImage(imageName);
                }
                images[imageName] = img;
            }
            return img;
        }
        /// <summary>
        /// Stores the image for imageName under id as well, so a later GetImage(id) hits the cache.
        /// </summary>
        internal void AddImage(string id, string imageName)
        {
            images[id] = GetImage(imageName);
        }
        /// <summary>
        /// Returns null for an empty id; otherwise it acts like LoadImage and treats the id as an
        /// image name on a miss.
        /// </summary>
        internal Image GetImage(string id)
        {
            if (String.IsNullOrEmpty(id))
                return null;
            return LoadImage(id);
        }
        internal void AddPopupMenu(string label)
        {
            if (popupMenu == null)
                popupMenu = new ContextMenuStrip();
            // The item's Name equals its label, and OnMenuClick passes that name to the container.
            popupMenu.Items.Add(label, null, new System.EventHandler(OnMenuClick)).Name = label;
        }
        internal void ShowPopupMenu(Point p)
        {
            if (popupMenu == null)
                return;
            Point actual = new Point(p.X - AutoScrollPosition.X, p.Y - AutoScrollPosition.Y);
            // The menu opens only when the pointer, in content coordinates, lies on the selected
            // item and StructureShowMenu returns true.
            StructureItem item = (selected_item != null && selected_item.Contains(ref actual)) ? selected_item : null;
            
			if (container != null && 
				item != null && 
				container.StructureShowMenu(p, item))
			{
                popupMenu.Show(this, new Point(p.X, p.Y));
			}
        }
        internal void OnMenuClick(Object sender, System.EventArgs e)
        {
            ToolStripItem item = (ToolStripItem)sender;
            if (container != null)
                container.StructureMenuClick(item.Name, selected_item);
        }
        internal bool BeginEdit(StructureItem structureItem)
        {
			// The container gets the arguments {0, item}. Only an explicit false blocks the edit;
			// any other result, null included, allows it.
			object[] args = new object[2] { 0, structureItem };
            object val = container.StructureNameEdit( args );
            if (val is bool && !(bool)val)
                return false;
            return true;
        }
        internal void SubmitEdit()
        {
            if (edited_item == null)
                return;
            // The new label is set before the container is asked with {2, item, true}, so the
            // handler sees it. An explicit false restores the old label and returns focus to the
            // edit box; otherwise the edit ends and the control repaints with sizes recalculated.
            string oldLabel = edited_item.label;
            edited_item.label = tf.Text;
			object[] args = new object[3] { 2, edited_item, true };
            object val = container.StructureNameEdit( args );
            if (val is bool && !(bool)val)
            {
                edited_item.label = oldLabel;
                tf.Focus();
                return;
            }
            TurnEditOff();
            this.recalculateSize = true;
            this.Refresh();
        }
        internal void UndoEdit()
        {
			// Sends the false flag and ignores the result; the label was never changed, so nothing
			// needs restoring.
			object[] args = new object[3] { 2, edited_item, false };
            container.StructureNameEdit( args );
            TurnEditOff();
        }
        internal void TurnEditOff()
        {
            if (edited_item != null)
                edited_item.SetEdit(false);
            edited_item = null;
            tf.Visible = false;
        }

        private void ScrollStructure(bool scrollUp)
        {
            // AutoScrollPosition reads as negative and is set as positive, hence the negation.
            // True adds one client height: at offset 100 with height 400 the target is 500.
            Point p = this.AutoScrollPosition;
            p.X = -p.X;
            p.Y = -p.Y;
            Point newPoint = p;
            if (scrollUp)
                newPoint.Y += this.ClientRectangle.Height;
            else
                newPoint.Y -= this.ClientRectangle.Height;
            if (p != newPoint)
                this.AutoScrollPosition = newPoint;
        }
        /// <summary>
        /// Scrolls only when the item's left or top edge lies outside the view. A hidden left edge
        /// is brought to the view's left; one past the right side aligns the item's right edge with
        /// the view's right side. Top and bottom work the same way: view top 0, height 300, item at
        /// 450–470 gives a new top of 170.
        /// </summary>
        internal void MakeItemVisible(StructureItem item)
        {
            Rectangle itemRect = item.clientRectangle;
            Point p = this.AutoScrollPosition;
            p.X = -p.X;
            p.Y = -p.Y;
            Point newPoint = p;
            Size clientSize = this.ClientSize;
            if (itemRect.Left < p.X)
            {
                newPoint.X = itemRect.Left;
            }
            else if (itemRect.Left > clientSize.Width + p.X)
                newPoint.X = itemRect.Right - clientSize.Width;

            if (itemRect.Top > clientSize.Height + p.Y)
            {
                newPoint.Y = itemRect.Bottom - clientSize.Height;
            }
            else if (itemRect.Top < p.Y)
                newPoint.Y = itemRect.Top;
            if (p != newPoint)
                this.AutoScrollPosition = newPoint;
        }

        /// <summary>
        /// Searches depth-first and returns the first node containing p. Each node is checked
        /// before its children, and the children of closed nodes are skipped.
        /// </summary>
        internal StructureItem GetNodeAt(StructureItem r, Point p)
        {
            if (r == null)
                return null;
            if (r.Contains(ref p))
                return r;
            if (!r.opened)
                return null;
            r = r.i_child;
            while (r != null)
            {
                StructureItem res = GetNodeAt(r, p);
                if (res != null)
                    return res;
                r = r.i_next;
            }
            return null;
        }

        private MouseEventArgs GetMouseEventArgs(EventArgs e)
        {
            // For events without mouse data, it builds the arguments from the current cursor
            // position and buttons, with a click count of 2.
            MouseEventArgs m = e as MouseEventArgs;
            if (m == null)
            {
                Point p = this.PointToClient(new Point(Control.MousePosition.X, Control.MousePosition.Y));
                m = new MouseEventArgs(Control.MouseButtons, 2, p.X, p.Y, 0);
            }
            return m;
        }
        /// <summary>
        /// Walks the tree in the same order as GetNodeAt but asks each node's ClickHandler, which
        /// may act on the click. It stops at the first node that returns true.
        /// </summary>
        private bool Check1(StructureItem r, Point p)
        {
            if (r.ClickHandler(ref p))
                return true;
            if (!r.opened)
                return false;
            r = r.i_child;
            while (r != null)
            {
                if (Check1(r, p)) return true;
                r = r.i_next;
            }
            return false;
        }


        protected override void WndProc(ref Message m)
        {
            // While an edit is open, a wheel message is swallowed and replaced by an OnScroll
            // call. A scrollbar message closes the edit without committing it and is not passed
            // on, so that scroll is dropped.
            if (edited_item != null)
            {
                if (m.Msg == MOUSEWHEEL)
                {
                    OnScroll(new ScrollEventArgs(ScrollEventType.SmallDecrement, 0));
                    return;
                }
                else if (m.Msg == WM_VSCROLL || m.Msg == WM_HSCROLL)
                {
                    TurnEditOff();
                    return;
                }
            }
            base.WndProc(ref m);
        }
        /// <summary>
        /// Relays the edit box's events to the Structure stored in s.
        /// </summary>
        internal class editListener
        {
            internal Structure s;

            internal editListener(Structure enclosingInstance, Structure s)
            {
                this.s = s;
            }
            public virtual void keyPressed(System.Object event_sender, KeyEventArgs e)
            {
                // Escape undoes the edit and Enter commits it; KeyValue is cast to Keys for the
                // comparison.
                Keys ch = (Keys)e.KeyValue;
                if (ch == Keys.Escape) // esc
                    s.UndoEdit();
                if (ch == Keys.Enter) // return
                    s.SubmitEdit();
            }
            public virtual void focusLost(System.Object event_sender, System.EventArgs e)
            {
                // Losing focus commits an open edit unless container.isPerformDelegate is set;
                // this needs a non-null container.
                if (s.edited_item != null && !s.container.isPerformDelegate)
                {
                    s.SubmitEdit();
                }
            }
        }
    }
}
