/*
 * A Windows Forms tab strip exposed to COM that keys each tab by an id (the page Name), labels it
 * with the page Text and paints every tab itself. COM callers drive it through
 * ISimpleTabbarComIncoming. It reports back by raising OnStart when its window handle is created
 * and OnClick with a page id when a tab is selected. Hidden pages wait in HiddenTabs while
 * InitialTabOrder remembers where every added id belongs, so showing a page puts it back in place;
 * MoveTab and the SetTabOrder methods rearrange shown pages. Each paint recomputes hover
 * highlighting from the cursor, because mouse moves invalidate the whole control.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using Aras.Diagnostics;
using System.Collections.Generic;
using System.Drawing.Drawing2D;
using System.Runtime.InteropServices;
using System.Security.Permissions;

namespace Aras.Client.Controls
{
    /// <summary>
    /// Exposed to COM with no generated class interface, so clients reach it through
    /// ISimpleTabbarComIncoming; ComSourceInterfaces ties the OnStart and OnClick events below, by
    /// name, to the members of ISimpleTabbarComEvents.
    /// </summary>
    [ComSourceInterfaces(typeof(ISimpleTabbarComEvents))]
    [Guid("53A1C69B-D424-461a-AC81-3A294B3EEE7A")]
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class SimpleTabbar : TabControl, ISimpleTabbarComIncoming
    {
        //variables for remembering the tab order before hiding a tab
        private List<TabPage> HiddenTabs;
        /// <summary>
        /// Ids of every added tab in the order they were added. An entry stays while its page is
        /// hidden, is swapped by MoveTab and is dropped by RemoveTab. InsertTabByInitialIndex
        /// compares positions in this list to put a reshown page back in place, and
        /// FindInitialIndex returns the first entry when an id appears twice.
        /// </summary>
        private List<string> InitialTabOrder;

        /// <summary>
        /// Raised from OnHandleCreated after the font is set, so a listener can fill the tabbar
        /// once the control has a window.
        /// </summary>
        private event OnStartHandler OnStart;

        /// <summary>
        /// Raised through FireTabSelected, both when a tab is selected and from SelectTab.
        /// </summary>
        private event OnClickHandler OnClick;

        private delegate void OnStartHandler();

        /// <summary>
        /// The argument is the page id (TabPage.Name), not its label.
        /// </summary>
        private delegate void OnClickHandler(string TabId);

        /// <summary>
        /// Runs once, before the first SimpleTabbar is built, so thread exception handling and
        /// visual styles are in place before any control handle exists.
        /// </summary>
        static SimpleTabbar()
        {
            UnhandledErrorHandler.AttachThreadExceptionHandler();

            Application.EnableVisualStyles();
        }

        /// <summary>
        /// Both tracking lists start empty; pages only appear through AddTab.
        /// </summary>
        public SimpleTabbar():base()
        {
            //We need to paint it ourselfs
            SetStyle(ControlStyles.UserPaint, true);
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            // Double buffering keeps the frequent full invalidations from mouse moves from
            // flickering, and ResizeRedraw repaints everything on resize so the page border
            // follows the new size.
            SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            SetStyle(ControlStyles.ResizeRedraw, true);

            HiddenTabs = new List<TabPage>();

            InitialTabOrder = new List<string>();
        }

        /// <summary>
        /// Runs on every handle creation, including a recreation, so the menu font is reapplied and
        /// OnStart raised again each time.
        /// </summary>
        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);

            Font = SystemFonts.MenuFont;

            if (OnStart != null)
                OnStart();
        }

        /// <summary>
        /// Subscribers to Selecting run first in the base call; a disabled target page then cancels
        /// the change whether it came from a click or the keyboard.
        /// </summary>
        protected override void OnSelecting(TabControlCancelEventArgs e)
        {
            base.OnSelecting(e);

            if (e.TabPage != null)
                if (!e.TabPage.Enabled)
                    e.Cancel = true;
        }

        /// <summary>
        /// If a disabled page still ends up selected, selection moves to the next page, or to the
        /// previous one when it is last; a single disabled page stays selected. Setting
        /// SelectedIndex re-enters this method for the new page. Example: four pages with the
        /// disabled one at index 3 selected, so selection moves to index 2.
        /// </summary>
        protected override void OnSelected(TabControlEventArgs e)
        {
            base.OnSelected(e);

            if (e.TabPage != null)
            {
                if (!e.TabPage.Enabled)
                {
                    if (TabPages.Count > (e.TabPageIndex + 1))
                        SelectedIndex = (e.TabPageIndex + 1);
                    else
                        if (e.TabPageIndex > 0)
                            SelectedIndex = (e.TabPageIndex - 1);
                }
            }

            if (e.TabPage != null)
                FireTabSelected(e.TabPage.Name);
        }

        /// <summary>
        /// Taking focus on a left click matters because PaintTab only draws the focus rectangle
        /// while the control is focused.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);

            if (MouseButtons.Left == e.Button)
                if (!Focused)
                    Focus();

        }

        /// <summary>
        /// Hover colours are chosen from the cursor position at paint time, so every move forces a
        /// full repaint.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            Invalidate();
        }

        /// <summary>
        /// One more repaint after the cursor leaves clears any hover highlight.
        /// </summary>
        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);

            Invalidate();
        }

        /// <summary>
        /// Nothing happens without a subscriber. The Assert stops the stack walk for the
        /// UnmanagedCode permission at this frame, so callers higher on the stack need not hold it
        /// while handlers, including any attached through the COM event interface, run.
        /// </summary>
        private void FireTabSelected(string tabId)
        {
            if (OnClick != null)
            {
                SecurityPermission Permission = new SecurityPermission(SecurityPermissionFlag.UnmanagedCode);

                Permission.Assert();

                OnClick(tabId);
            }
        }

        /// <summary>
        /// With a parent, the parent's background and its own paint are drawn into this control's
        /// Graphics so the parent shows through. clipRect is moved into parent coordinates and the
        /// origin shifted by -Location, then the saved state is restored. Example: at Location
        /// (10,20), clip (0,0,100,30) becomes (10,20,100,30) and parent point (10,20) lands at
        /// (0,0). Without a parent, a vertical light gradient over Bounds is used instead.
        /// </summary>
        private void PaintTransparentBackground(Graphics g, Rectangle clipRect)
        {
            if (Parent != null)
            {
                clipRect.Offset(Location);
                using (PaintEventArgs e = new PaintEventArgs(g, clipRect))
                {
                    GraphicsState state = g.Save();

                    g.SmoothingMode = SmoothingMode.HighSpeed;

                    try
                    {
                        g.TranslateTransform(-Location.X, -Location.Y);

                        InvokePaintBackground(Parent, e);
                        InvokePaint(Parent, e);
                    }
                    finally
                    {
                        g.Restore(state);
                        clipRect.Offset(Location.X * -1, Location.Y * -1);
                    }
                }
            }
            else
            {
                using (LinearGradientBrush HB = new LinearGradientBrush(
                    Bounds, SystemColors.ControlLightLight, SystemColors.ControlLight, LinearGradientMode.Vertical))
                    g.FillRectangle(HB, Bounds);
            }
        }

        /// <summary>
        /// Order matters: background first, then every tab shape, then the border around the page,
        /// then a light line under the selected tab drawn over that border so the tab joins its
        /// page.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            PaintTransparentBackground(e.Graphics, ClientRectangle);

            if (TabCount > 0)
            {
                for (int i = 0; i < TabCount; i++)
                    PaintTab(e, i);
            }

            //Draw a rectangle around the tabarea
            if (TabCount > 0)
            {
                // Falls back to the first page's bounds when nothing is selected.
                Rectangle rect = TabPages[0].Bounds;

                if (SelectedTab != null)
                    rect = SelectedTab.Bounds;

                // Inflating by one puts the border just outside the page area rather than over its
                // content.
                rect.Inflate(1, 1);

                ControlPaint.DrawBorder(e.Graphics, rect, ProfessionalColors.ToolStripBorder, ButtonBorderStyle.Solid);
            }

            // SelectedIndex is -1 when nothing is selected; the count check keeps GetTabRect from
            // getting an index past the end.
            if (SelectedIndex != -1 && TabPages.Count > SelectedIndex)
            {
                Rectangle rect = GetTabRect(SelectedIndex);

                e.Graphics.DrawLine(SystemPens.ControlLightLight, rect.Left, rect.Bottom + 1, rect.Right, rect.Bottom + 1);
            }
        }

        /// <summary>
        /// Finds the page with the TabPages key indexer, and an unknown id does nothing. OnClick
        /// fires here even if the page was already selected. Every public member below follows the
        /// same pattern: an exception is passed to UnhandledErrorHandler.HandleException and then
        /// rethrown to the caller.
        /// </summary>
        public void SelectTab(string tabId)
        {
            try
            {
                TabPage item = GetTab(tabId);
                if (item != null)
                {
                    base.SelectTab(item);
                    FireTabSelected(tabId);
                }
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Draw order is fill, outline, top highlight, focus rectangle (selected tab while focused
        /// only) and then text on top. Focus rectangle example with Padding (6,3): horzF is 3 and
        /// vertF is 2, so the tab rect moves right 4 and down 2, narrows by 7 and loses 6 in
        /// height.
        /// </summary>
        private void PaintTab(PaintEventArgs e, int index)
        {
            GraphicsPath path = GetPath(index);

            PaintTabBackground(e.Graphics, index, path);

            PaintTabBorder(e.Graphics, path);

            PaintTabTopBorder(e.Graphics, index, path);

            if (index == SelectedIndex && this.Focused)
            {
                Rectangle rect = GetTabRect(index);
                int horzF = (Padding.X + 1) / 2;
                int vertF = (Padding.Y + 1) / 2;

                rect.Offset(horzF + 1, vertF);
                rect.Width -= 2 * horzF + 1;
                rect.Height -= 2 * horzF;

                ControlPaint.DrawFocusRectangle(e.Graphics, rect);
            }

            PaintTabText(e.Graphics, index);
        }

        /// <summary>
        /// Builds one tab's outline from GetTabRect. The selected tab rises 2 pixels above its rect
        /// and reaches 1 pixel past each side and below. The tab just before it has a cut top-left
        /// corner and a square right edge, the tab just after has a square top-left corner and a
        /// cut top-right one, and other tabs have both top corners cut by 2 pixels.
        /// PaintTabTopBorder reads the top edge from these point indices.
        /// </summary>
        private GraphicsPath GetPath(int index)
        {
            GraphicsPath path = null;
            GraphicsPath res = null;

            // path is cleared after being handed to res, so the finally block disposes it only
            // when building threw before that point.
            try
            {
                path = new GraphicsPath();
                Rectangle rect = GetTabRect(index);

                if (index == SelectedIndex)
                {
                    path.AddLine(rect.Left - 1, rect.Top, rect.Left + 1, rect.Top - 2);
                    path.AddLine(rect.Right - 1, rect.Top - 2, rect.Right + 1, rect.Top);
                    path.AddLine(rect.Right + 1, rect.Bottom + 1, rect.Left - 1, rect.Bottom + 1);
                    path.AddLine(rect.Left - 1, rect.Bottom + 1, rect.Left - 1, rect.Top);
                }
                else if (SelectedIndex - index == 1)
                {
                    path.AddLine(rect.Left + 1, rect.Top + 2, rect.Left + 3, rect.Top);
                    path.AddLine(rect.Right - 1, rect.Top, rect.Right - 1, rect.Bottom + 1);
                    path.AddLine(rect.Left + 1, rect.Bottom + 1, rect.Left + 1, rect.Top + 2);
                }
                else if (SelectedIndex - index == -1)
                {
                    path.AddLine(rect.Left + 1, rect.Top, rect.Right - 3, rect.Top);
                    path.AddLine(rect.Right - 1, rect.Top + 2, rect.Right - 1, rect.Bottom + 1);
                    path.AddLine(rect.Left + 1, rect.Bottom + 1, rect.Left + 1, rect.Top);
                }
                else
                {
                    path.AddLine(rect.Left + 1, rect.Top + 2, rect.Left + 3, rect.Top);
                    path.AddLine(rect.Right - 3, rect.Top, rect.Right - 1, rect.Top + 2);
                    path.AddLine(rect.Right - 1, rect.Bottom + 1, rect.Left + 1, rect.Bottom + 1);
                    path.AddLine(rect.Left + 1, rect.Bottom + 1, rect.Left + 1, rect.Top + 2);
                }

                res = path;
                path = null;
            }
            finally
            {
                if (path != null)
                    path.Dispose();
            }

            return res;
        }

        /// <summary>
        /// A LinearGradientBrush throws on a zero-width or zero-height rectangle, so tabs one pixel
        /// or less in either direction are left unfilled.
        /// </summary>
        private void PaintTabBackground(Graphics graph, int index, GraphicsPath path)
        {
            Rectangle tabBounds = GetTabRect(index);

            if (tabBounds.Height > 1 && tabBounds.Width > 1)
            {
                using (LinearGradientBrush backBrush = new LinearGradientBrush(tabBounds,
                   ProfessionalColors.ToolStripGradientBegin,
                   ProfessionalColors.ToolStripGradientEnd,
                   LinearGradientMode.Vertical))
                {
                    backBrush.LinearColors = new Color[] {
                       ProfessionalColors.ToolStripGradientBegin,
                       ProfessionalColors.ToolStripGradientEnd };

                    // Hover colours apply only to an enabled, unselected tab under the cursor; the
                    // selected check after it overrides earlier choices, so the selected tab is
                    // always one flat colour.
                    if (tabBounds.Contains(PointToClient(MousePosition)) && index != SelectedIndex && TabPages[index].Enabled)
                        backBrush.LinearColors = new Color[] {
                          ProfessionalColors.SeparatorLight,
                          ProfessionalColors.ToolStripGradientMiddle };

                    if (index == SelectedIndex)
                        backBrush.LinearColors = new Color[] {
                          ProfessionalColors.GripLight,
                          ProfessionalColors.GripLight };

                    graph.FillPath(backBrush, path);
                }
            }
        }

        private void PaintTabBorder(Graphics graph, GraphicsPath path)
        {
            using (Pen borderPen = new Pen(ProfessionalColors.ToolStripBorder))
            {
                graph.DrawPath(borderPen, path);
            }
        }

        /// <summary>
        /// Highlights the top edge of the selected tab always and of any other tab only while the
        /// cursor is over it. Each case draws one line along the top edge and two lighter lines
        /// just inside it, using the point indices that match the shape GetPath built for that tab.
        /// </summary>
        private void PaintTabTopBorder(Graphics graph, int index, GraphicsPath path)
        {
            Rectangle rect = GetTabRect(index);

            if (index == SelectedIndex)
            {
                using (Pen bluePen = new Pen(ProfessionalColors.ButtonPressedGradientBegin))
                    graph.DrawLine(bluePen, path.PathPoints[1], path.PathPoints[2]);

                PointF from = new PointF(path.PathPoints[0].X + 2, path.PathPoints[0].Y - 1);
                PointF to = new PointF(path.PathPoints[3].X - 2, path.PathPoints[3].Y - 1);
                using (Pen bluePen = new Pen(ProfessionalColors.ButtonCheckedGradientMiddle))
                {
                    graph.DrawLine(bluePen, from, to);

                    from.X = path.PathPoints[0].X + 1;
                    from.Y = path.PathPoints[0].Y;

                    to.X = path.PathPoints[3].X - 1;
                    to.Y = path.PathPoints[3].Y;

                    graph.DrawLine(bluePen, from, to);
                }
            }
            else if (rect.Contains(PointToClient(MousePosition)))
            {
                // Tab just before the selected one: its top edge runs from point 1 to point 2, and
                // the lighter lines sit 1 and 2 pixels below it.
                if (SelectedIndex - index == 1) //EDGE right of selected
                {
                    using (Pen bluePen = new Pen(ProfessionalColors.ButtonPressedGradientBegin))
                        graph.DrawLine(bluePen, path.PathPoints[1], path.PathPoints[2]);

                    PointF from = new PointF(path.PathPoints[1].X, path.PathPoints[1].Y + 1);
                    PointF to = new PointF(path.PathPoints[2].X - 1, path.PathPoints[2].Y + 1);
                    using (Pen bluePen = new Pen(ProfessionalColors.ButtonCheckedGradientMiddle))
                    {
                        graph.DrawLine(bluePen, from, to);

                        from.X = path.PathPoints[1].X - 1;
                        from.Y = path.PathPoints[1].Y + 2;
                        to.X = path.PathPoints[2].X;
                        to.Y = path.PathPoints[2].Y + 2;

                        graph.DrawLine(bluePen, from, to);
                    }
                }
                else if (index - SelectedIndex == 1) // EDGE left of selected
                {
                    PointF from = new PointF(path.PathPoints[0].X + 1, path.PathPoints[0].Y);

                    using (Pen bluePen = new Pen(ProfessionalColors.ButtonPressedGradientBegin))
                        graph.DrawLine(bluePen, from, path.PathPoints[1]);

                    from.X = path.PathPoints[0].X + 1;
                    from.Y = path.PathPoints[0].Y + 1;
                    PointF to = new PointF(path.PathPoints[1].X, path.PathPoints[1].Y + 1);
                    using (Pen bluePen = new Pen(ProfessionalColors.ButtonCheckedGradientMiddle))
                    {
                        graph.DrawLine(bluePen, from, to);

                        from.X = path.PathPoints[0].X + 1;
                        from.Y = path.PathPoints[0].Y + 2;

                        to.X = path.PathPoints[1].X + 1;
                        to.Y = path.PathPoints[1].Y + 2;

                        graph.DrawLine(bluePen, from, to);
                    }
                }
                else // TAB
                {
                    // Any other hovered tab gets the same lines as the selected tab, along points
                    // 1 to 2 and between points 0 and 3.
                    using (Pen bluePen = new Pen(ProfessionalColors.ButtonPressedGradientBegin))
                        graph.DrawLine(bluePen, path.PathPoints[1], path.PathPoints[2]);

                    using (Pen bluePen = new Pen(ProfessionalColors.ButtonCheckedGradientMiddle))
                    {
                        PointF from = new PointF(path.PathPoints[0].X + 2, path.PathPoints[0].Y - 1);
                        PointF to = new PointF(path.PathPoints[3].X - 2, path.PathPoints[3].Y - 1);
                        graph.DrawLine(bluePen, from, to);

                        from.X = path.PathPoints[0].X + 1;
                        from.Y = path.PathPoints[0].Y;

                        to.X = path.PathPoints[3].X - 1;
                        to.Y = path.PathPoints[3].Y;

                        graph.DrawLine(bluePen, from, to);
                    }
                }
            }
        }

        /// <summary>
        /// Text is centred in the tab rect moved down 2 pixels; the selected tab moves up 3 more (1
        /// up overall) to follow its raised outline. Long labels end in an ellipsis, disabled tabs
        /// are greyed, and the control's font is drawn in regular style.
        /// </summary>
        private void PaintTabText(Graphics graph, int index)
        {
            Rectangle tabBounds = GetTabRect(index);

            Rectangle textBounds = new Rectangle(tabBounds.Left, tabBounds.Top + 2, tabBounds.Width, tabBounds.Height);

            if (index == SelectedIndex)
                textBounds.Y -= 3;

            string tabText = TabPages[index].Text;

            using (StringFormat stringFlags = new StringFormat())
            {
                stringFlags.Alignment = StringAlignment.Center;
                stringFlags.LineAlignment = StringAlignment.Center;
                stringFlags.Trimming = StringTrimming.EllipsisCharacter;

                Brush textBrush = null;

                if (!TabPages[index].Enabled)
                    textBrush = SystemBrushes.ControlDark;
                else
                    textBrush = SystemBrushes.ControlText;

                using (Font regularFont = new Font(Font, FontStyle.Regular))
                    graph.DrawString(tabText, regularFont, textBrush, textBounds, stringFlags);
            }
        }

        /// <summary>
        /// Returns the id of the selected page, or null when none is selected.
        /// </summary>
        public string GetSelectedTab()
        {
            try
            {
                TabPage tab = SelectedTab;

                return tab == null ? null : tab.Name;
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Works like SetTabOrder but matches labels and always splits on a single comma; null or
        /// empty input removes every page through Clear. Example: "Two,One" becomes "Two,One,",
        /// yields "Two" and then "One", after which no comma remains and the loop ends. Unknown
        /// labels are skipped.
        /// </summary>
        public void SetTabOrderByLabel(string tabOrder)
        {
            try
            {
                String separator = ",";

                if ((tabOrder == null) || (tabOrder.Length == 0))
                {
                    Clear();
                    return;
                }

                int left = 0;
                ArrayList tabPages = ArrayList.Synchronized(new ArrayList(10));
                tabOrder = tabOrder + separator;

                for (int index = tabOrder.IndexOf(separator); index > -1; index = tabOrder.IndexOf(separator))
                {
                    string label = tabOrder.Substring(0, index);
                    tabOrder = tabOrder.Substring(index + 1);

                    TabPage tabPage = GetTabByLabel(label);

                    if (tabPage != null)
                    {
                        tabPages.Add(tabPage);

                        if (tabPage.Visible == true)
                        {
                            // Shown pages get left-to-right locations by cumulative width, so
                            // widths 80 and 60 give X of 0 and 80; the actual order comes from
                            // ApplyTabOrder below.
                            tabPage.Location = new System.Drawing.Point(left, 0);
                            left = left + tabPage.Size.Width;
                        }
                    }
                }

                ApplyTabOrder(tabPages);

                this.Invalidate();
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// The page's Name holds the id and its Text the label, and the id is appended to
        /// InitialTabOrder for later reshows and MoveTab. tabPage is nulled once the collection
        /// holds it, so the finally block disposes it only if construction or Add threw.
        /// </summary>
        public void AddTab(string id, string label)
        {
            try
            {
                TabPage tabPage = null;

                try
                {
                    tabPage = new TabPage(label);
                    tabPage.Name = id;
                    tabPage.Dock = System.Windows.Forms.DockStyle.Left;
                    TabPages.Add(tabPage);
                    InitialTabOrder.Add(id);
                    tabPage = null;
                }
                finally
                {
                    if (tabPage != null)
                        tabPage.Dispose();
                }
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Removes the first shown page with this exact id and the first matching InitialTabOrder
        /// entry. A hidden page is not in TabPages, so only its order entry goes; an unknown id
        /// changes nothing.
        /// </summary>
        public virtual void RemoveTab(string id)
        {
            try
            {
                RemoveTabById(id);
                InitialTabOrder.Remove(id);
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Goes through RemoveTab so the order entry is dropped as well; when several pages share
        /// the label, the first one is removed.
        /// </summary>
        public void RemoveTabByLabel(string label)
        {
            try
            {
                TabPage tabPage = GetTabByLabel(label);

                if (tabPage != null)
                    RemoveTab(tabPage.Name);
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Only flips Enabled; OnSelecting then refuses the page and painting greys it. An unknown
        /// id still causes a repaint.
        /// </summary>
        public void SetTabEnabled(string id, bool enabled)
        {
            try
            {
                TabPage tabPage = TabPages[id];

                if (tabPage != null)
                    tabPage.Enabled = enabled;

                this.Invalidate();
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Hiding takes the page out of TabPages into HiddenTabs but keeps its InitialTabOrder
        /// entry; an id that is not shown is ignored. Showing finds the id in HiddenTabs by ordinal
        /// match and reinserts it at its remembered position; an id that is not hidden is ignored.
        /// </summary>
        public void SetTabVisible(string Id, bool doVisible)
        {
            try
            {
                if (doVisible)
                {
                    //try to find it in HiddenTabs
                    for (int i = 0; i < HiddenTabs.Count; i++)
                        if (HiddenTabs[i].Name.Equals(Id, StringComparison.Ordinal))
                        {
                            //insert it back in correct order
                            InsertTabByInitialIndex(HiddenTabs[i]);

                            //remove from the temp list
                            HiddenTabs.RemoveAt(i);
                            this.Invalidate();
                            // Stopping at the first match also keeps the loop from reading on
                            // after the entry just removed.
                            break;
                        }
                }
                else
                {
                    TabPage tabPage = GetTab(Id);

                    if (tabPage != null)
                    {
                        HiddenTabs.Add(tabPage);
                        TabPages.Remove(tabPage);
                        this.Invalidate();
                    }
                }
            }
            catch(Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        //find tab by Id
        private int FindInitialIndex(string Id)
        {
            // Linear ordinal search giving the first position of the id in InitialTabOrder, or -1.
            for (int i = 0; i < InitialTabOrder.Count; i++)
                if (InitialTabOrder[i].Equals(Id, StringComparison.Ordinal))
                    return i;

            return -1;
        }

        //inserts a tab based on the tab initial index
        private void InsertTabByInitialIndex(TabPage TabToInsert)
        {
            // Example: InitialTabOrder [a, b, c, d] with [a, d] shown; reinserting c (position 2)
            // walks past a (0), stops at d (3) and inserts at 1, giving [a, c, d]. An id missing
            // from InitialTabOrder is appended to both lists. Shown pages with unknown ids rank
            // -1, so the walk passes over them.
            int ToInsertIndex = FindInitialIndex(TabToInsert.Name);

            if (ToInsertIndex == -1)
            {
                //not found? add it
                TabPages.Add(TabToInsert);
                InitialTabOrder.Add(TabToInsert.Name);
                return;
            }

            // With no pages shown there is nothing to compare against, so the page is simply
            // added.
            if (TabPages.Count == 0)
            {
                TabPages.Add(TabToInsert);
                return;
            }

            int i = 0;

            //find the index to insert at based on InitialTabOrder
            while (i < TabPages.Count && ToInsertIndex > FindInitialIndex(TabPages[i].Name))
                i++;

            //check for end of the tab pages            
            if (i != TabPages.Count)
                TabPages.Insert(i, TabToInsert);
            else
                TabPages.Add(TabToInsert);
        }

        //puts the given pages first, in the given order
        private void ApplyTabOrder(ArrayList tabPages)
        {
            // Taking a page out can move the selection, so the selected tab is selected again.
            TabPage selectedTab = SelectedTab;
            // Each listed page is removed and reinserted at slot i, so listed pages end up first
            // in list order and the rest keep their order behind them. Example: pages [a, b, c]
            // with list [c, a]; c goes to 0 giving [c, a, b], then a is reinserted at 1. Math.Min
            // keeps the insert index within the collection.
            for (int i = 0; i < tabPages.Count; i++)
            {
                TabPage page = (TabPage)tabPages[i];
                TabPages.Remove(page);
                TabPages.Insert(Math.Min(i, TabPages.Count), page);
            }
            if (selectedTab != null)
                SelectedTab = selectedTab;
        }

        /// <summary>
        /// Breaking right after Remove ends the foreach before it continues over the changed
        /// collection.
        /// </summary>
        private void RemoveTabById(string id)
        {
            foreach (TabPage tabPage in TabPages)
            {
                if (tabPage.Name.Equals(id, StringComparison.Ordinal))
                {
                    TabPages.Remove(tabPage);
                    break;
                }
            }
        }

        /// <summary>
        /// Joins the ids of shown pages in display order, leaving hidden pages out; a null
        /// separator means a comma and no pages gives an empty string. Example: pages a and b with
        /// ";" give "a;b".
        /// </summary>
        public string GetTabOrder(string separator)
        {
            try
            {
                if (separator == null)
                    separator = ",";

                String str = "";

                for (int index = 0; index < TabPages.Count; index++)
                    str = str + ((index > 0) ? separator : "") + TabPages[index].Name;

                return str;
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Splits tabOrder by separator (a comma when null) and moves the named pages to the front
        /// in that order through ApplyTabOrder. Unknown ids are skipped, and InitialTabOrder is not
        /// changed. Null or empty input removes every page through Clear. Example: "b||a" with "||"
        /// becomes "b||a||" and yields "b" and then "a".
        /// </summary>
        public virtual void SetTabOrder(string tabOrder, string separator)
        {
            try
            {
                if (separator == null)
                    separator = ",";

                if (tabOrder == null || tabOrder.Length == 0)
                {
                    Clear();
                    return;
                }

                int left = 0;
                ArrayList tabPages = ArrayList.Synchronized(new ArrayList(10));
                tabOrder = tabOrder + separator;

                for (int index = tabOrder.IndexOf(separator); index > -1; index = tabOrder.IndexOf(separator))
                {
                    string tabId = tabOrder.Substring(0, index);
                    // Cutting past the whole separator, and at least one character, leaves the
                    // rest of the list for the next IndexOf.
                    tabOrder = tabOrder.Substring(index + Math.Max(separator.Length, 1));

                    TabPage tabPage = GetTab(tabId);

                    if (tabPage != null)
                    {
                        tabPages.Add(tabPage);

                        if (tabPage.Visible == true)
                        {
                            tabPage.Location = new System.Drawing.Point(left, 0);
                            left = left + tabPage.Size.Width;
                        }
                    }
                }

                ApplyTabOrder(tabPages);

                Invalidate();
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Swaps the named page with the page at NewIndex instead of shifting the pages between
        /// them. Their InitialTabOrder entries are swapped too, so a later reshow keeps the new
        /// order. NewIndex is clamped into range, and nothing happens with fewer than two pages or
        /// an unknown id. Example: pages [a, b, c] and MoveTab("a", 5) clamps to 2 and gives [c, b,
        /// a].
        /// </summary>
        public void MoveTab(string TabId, int NewIndex)
        {
            try
            {
                if (TabPages.Count > 1)
                {
                    if (NewIndex < 0)
                        NewIndex = 0;
                    else
                        if (NewIndex >= TabPages.Count)
                        NewIndex = TabPages.Count - 1;

                    for (int i = 0; i < TabPages.Count; i++)
                    {
                        TabPage Tab = TabPages[i];

                        // Plain string Equals, so the id match is ordinal and case-sensitive.
                        if (Tab.Name.Equals(TabId))
                        {
                            if (i != NewIndex)
                            {
                                //get the index of the current tab to move
                                int CurrentInitialIndex = FindInitialIndex(Tab.Name);

                                //get the index of the current tab at the destination index
                                int InitialIndexAtDestination = FindInitialIndex(TabPages[NewIndex].Name);

                                //switch the tabs
                                InitialTabOrder[CurrentInitialIndex] = TabPages[NewIndex].Name;

                                InitialTabOrder[InitialIndexAtDestination] = Tab.Name;



                                //reorder the selected tab based on the TabId;
                                TabPages[i] = TabPages[NewIndex];
                                TabPages[NewIndex] = Tab;
                            }
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns the id of the first shown page whose label equals label exactly, or null.
        /// </summary>
        public string GetTabId(string label)
        {
            try
            {
                TabPage tab = GetTabByLabel(label);
                return tab == null ? null : tab.Name;
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns the label of the shown page with this id, or null; hidden pages are not found.
        /// </summary>
        public virtual string GetTabLabel(string id)
        {
            try
            {
                TabPage tab = GetTab(id);

                return tab == null ? null : tab.Text;
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Only empties TabPages; InitialTabOrder and HiddenTabs keep their entries, so hidden
        /// pages can still be shown and FindInitialIndex keeps finding an id's older first entry.
        /// </summary>
        public void Clear()
        {
            try
            {
                TabPages.Clear();
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Key lookup over shown pages by Name, returning null when no page matches.
        /// </summary>
        private TabPage GetTab(string id)
        {
            return TabPages[id];
        }

        /// <summary>
        /// Exact text match over shown pages, where the first match wins.
        /// </summary>
        private TabPage GetTabByLabel(string label)
        {
            foreach (TabPage tabPage in TabPages)
            {
                if (tabPage.Text == label)
                    return tabPage;
            }

            return null;
        }
    }

    /// <summary>
    /// Outgoing IDispatch event interface whose members match the class's OnStart and OnClick
    /// events by name; the DispIds fix the dispatch numbers used to call COM listeners.
    /// </summary>
    [Guid("8847F39F-D4C2-40f8-B723-4A8239CE2F93")]
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISimpleTabbarComEvents
    {
        [DispId(1610743808)]
        void OnStart();

        [DispId(1610743809)]
        void OnClick(String TabId);
    }

    /// <summary>
    /// Incoming interface that COM clients call; SimpleTabbar implements every member, and with
    /// ClassInterfaceType.None this is the interface those clients use.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComVisible(true)]
    [Guid("12F0EDC8-6FDF-4430-9834-1B4002410008")]
    public interface ISimpleTabbarComIncoming
    {
        void AddTab(string id, string label);
        void Clear();
        string GetTabId(string label);
        string GetTabLabel(string id);
        string GetTabOrder(string separator);
        string GetSelectedTab();
        /// <summary>
        /// new_index is clamped into range by MoveTab.
        /// </summary>
        void MoveTab(string TabId, int new_index);
        void RemoveTab(string id);
        void RemoveTabByLabel(string label);
        void SelectTab(string id);
        void SetTabEnabled(string id, bool enabled);
        void SetTabOrder(string tabOrder, string separator);
        void SetTabOrderByLabel(string tabOrder);
        void SetTabVisible(string id, bool visible);
    }
}
