/*
 * A COM-visible WinForms user control that hosts a Structure tree control and exposes it to COM
 * callers. When the control loads, Init works out a base URI from the assembly location, creates
 * the Structure child and docks the container, and then Start tells the structure it has loaded.
 * Most public members hand off to that structure, and many of them route exceptions through
 * UnhandledErrorHandler. Drag events are re-raised with a DataObjectWrapper, and hovering a drag
 * over a closed or pruned node's marker starts a shared timer that opens the node after
 * ExpandCategoryDelay milliseconds. The internal dispatchers at the end raise private events, and
 * each one does so only when a handler is attached.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.Xml.XPath;
using System.Xml;
using Aras.Diagnostics;
using Aras.Client.Controls.Drag;
using Aras.Net;

namespace Aras.Client.Controls
{
    [System.Runtime.InteropServices.ComSourceInterfaces(typeof(IStructureComEvents))]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.Guid("F50E37A8-30A2-4ef1-99F1-EBAE3158ACBD")]
    [System.Runtime.InteropServices.ComVisible(true)]
    public class StructureContainer : System.Windows.Forms.UserControl, IStructureComIncoming
    {
        /// <summary>
        /// Runs once per process, before the first instance. Visual styles only affect controls
        /// created after EnableVisualStyles is called, so it has to run here rather than in Init.
        /// </summary>
        static StructureContainer()
        {
            UnhandledErrorHandler.AttachThreadExceptionHandler();
            Application.EnableVisualStyles();
        }

        /// <summary>
        /// Starts as true. Start sets it to true, Stop (called from Dispose) sets it to false, and
        /// IsActive reports it.
        /// </summary>
        private bool isActiveVar = true;

        #region delegates
        /// <summary>
        /// Each delegate/event pair below is raised only through the matching dispatcher in the
        /// last region, and that dispatcher does nothing when no handler is attached.
        /// </summary>
        private delegate void StructureClickDelegate(IPointWrapperComIncoming WhereClicked);
        private event StructureClickDelegate StructureOnClick;
        private delegate void StructureLoadDelegate();
        private event StructureLoadDelegate StructureOnLoad;
        private delegate void StrucutreDoubleClickDelegate(IStructureItemComIncoming structureItem);
        private event StrucutreDoubleClickDelegate StructureOnDbClick;
        private delegate void StrucutreMenuClickDelegate(string text, IStructureItemComIncoming structureItem);
        private event StrucutreMenuClickDelegate StructureOnMenuClick;
        private delegate bool StrucutreMenuShowDelegate(IPointWrapperComIncoming WhereClicked, IStructureItemComIncoming structureItem);
        private event StrucutreMenuShowDelegate StructureOnMenuShow;
        private delegate object StrucutreNameEditDelegate(int mode, IStructureItemComIncoming str, object confirmed);
        private event StrucutreNameEditDelegate StructureOnNameEdit;
        private delegate void StrucutreOpenItemDelegate(IStructureItemComIncoming structureItem);
        private event StrucutreOpenItemDelegate StructureOnOpenItem;
        #endregion delegates

        #region internal field
        /// <summary>
        /// Backing field for BaseUri. Init assigns it, and GetImage(string) builds image paths on
        /// top of it.
        /// </summary>
        private Uri BASEURIVar;
        internal Structure structure;
        internal bool editable;
        internal bool isPerformDelegate = false;
        #endregion

        /// <summary>
        /// The order of steps matters here: the base URI must exist before anything loads images,
        /// and the structure is sized and added to Controls before its own Init runs.
        /// </summary>
        internal void Init()
        {
            InitializeComponent();
            string absoluteUrl = DocumentBase.AbsoluteUri;
            absoluteUrl = absoluteUrl.Substring(0, absoluteUrl.LastIndexOfAny(new char[] {'/', '\\'}) -1);
            BaseUri = new Uri(absoluteUrl.Substring(0, absoluteUrl.LastIndexOfAny(new char[] { '/', '\\' }) +1));
            structure = new Structure(this);
            // Copies the container's current size so the structure has sensible bounds before
            // Dock/Controls.Add lay it out.
            structure.Size = Size;
            Dock = DockStyle.Fill;
            Controls.Add(structure);
            structure.Init();
            structure.BringToFront();
        }
        
        #region IStructureComIncoming Members

        public Uri BaseUri
        {
            get
            {
                return BASEURIVar;
            }
            set
            {
                BASEURIVar = value;
            }
        }

        public string GetStructure()
        {
            return structure.GetStructure();
        }

        /// <summary>
        /// The try/catch pattern used across this class passes the exception to
        /// UnhandledErrorHandler and then rethrows it, so the COM caller still receives the error.
        /// </summary>
        public IStructureItemComIncoming GetSelectedItem()
        {
            try
            {
                return structure.selected_item;
            }
            catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
        }

        /// <summary>
        /// Every call builds a new wrapper around the structure's shared popupMenu, with the
        /// structure's OnMenuClick wired as the click handler.
        /// </summary>
        public IContextMenuWrapperComIncoming GetMenu()
        {
            try
            {
                return new ContextMenuWrapper(this.structure.popupMenu, new EventHandler(structure.OnMenuClick));
            }
            catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
        }

        public void SetXmlDoc(string value)
        {
            structure.XMLdoc = value;
        }

        public string GetXmlDoc()
        {
            return structure.XMLdoc;
        }
        #endregion

        #region public properties

        /// <summary>
        /// Takes the executing assembly's CodeBase and strips the file name, so the result ends in
        /// a separator. Because this is virtual, an override changes the BaseUri that Init
        /// computes.
        /// </summary>
        public virtual Uri DocumentBase
        {
            get
            {
                System.Reflection.Assembly ass = System.Reflection.Assembly.GetExecutingAssembly();
                string strPath = StripFileName(ass.CodeBase);
                return new Uri(strPath);
            }
        }

        /// <summary>
        /// The delay, in milliseconds, before a drag hover opens a node (300 by default).
        /// OnDragOver assigns it to Timer.Interval, and WinForms Timer rejects values below 1 with
        /// ArgumentOutOfRangeException.
        /// </summary>
        public int ExpandCategoryDelay
        {
            get
            {
                try
                {
                    return this.expandCategoryDelay;
                }
                catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
            }
            set
            {
                try
                {
                    this.expandCategoryDelay = value;
                }
                catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
            }
        }

        public bool Editable
        {
            get
            {
                try
                {
                    return this.editable;
                }
                catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
            }
            set
            {
                try
                {
                    this.editable = value;
                }
                catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
            }
        }
        #endregion public properties

        #region methods
        private int expandCategoryDelay = 300;
        /// <summary>
        /// The id of the node whose drag-open is pending; an empty string means none is pending. It
        /// is cleared by the tick, by DragLeave, and by hovering anything other than an openable
        /// marker.
        /// </summary>
        private string currentDragOverNodeId = "";
        private Timer _expandNodeTimer;
        /// <summary>
        /// Creates the timer lazily on first use and hooks Tick exactly once. Dispose releases it
        /// and sets the field back to null.
        /// </summary>
        private Timer ExpandNodeTimer 
        {
            get
            {
                if(_expandNodeTimer == null)
                {
                    _expandNodeTimer = new Timer();
                    _expandNodeTimer.Tick += new EventHandler(this.ExpandNodeTimer_Tick);
                }
                
                return this._expandNodeTimer;
            }
        }

        /// <summary>
        /// Opens the pending node, then clears the id. The timer keeps running after this, but
        /// later ticks find an empty id and do nothing until OnDragOver records a new one.
        /// </summary>
        private void ExpandNodeTimer_Tick(object sender, EventArgs e)
        {
            if(!string.IsNullOrEmpty(this.currentDragOverNodeId))
            {
                DoOpenItem();
            }
            this.currentDragOverNodeId = "";
        }

        protected override void OnGotFocus(System.EventArgs e)
        {
            base.OnGotFocus(e);
            // After Init, the structure's parent is this container. Focus is forwarded only when
            // that parent is not already focused.
            if ((this.structure != null) && !(this.structure.Parent as ScrollableControl).Focused)
            {
                (this.structure.Parent as ScrollableControl).Focus();
            }
        }

        /// <summary>
        /// Called from OnLoad after Init, so the structure exists. The null check covers calls made
        /// before Init.
        /// </summary>
        private void Start()
        {
            isActiveVar = true;
            if (structure != null)
            {
                structure.OnLoad();
            }
        }

        private void Stop()
        {
            isActiveVar = false;
        }
        
        /// <summary>
        /// Setting recalculateSize makes the following Refresh recompute the layout for the new
        /// value rather than reuse cached sizes.
        /// </summary>
        public void SetLayout(int layout)
        {
            try
            {
                structure.layout = layout;
                structure.recalculateSize = true;
                structure.Refresh();
                (this.structure.Parent as ScrollableControl).Focus();
            }
            catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
        }

        public void Load(string url)
        {
            try
            {
                structure.Load(url);
            }
            catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
        }

        public void Clear()
        {
            structure.Clear();
        }

        /// <summary>
        /// LoadXml runs before Clear, so malformed XML throws while the current tree is still
        /// intact. The document element is expected to be named "Item", and it becomes a new root
        /// that is filled recursively with its children.
        /// </summary>
        public void InitXML(string xml)
        {
            try
            {
                XmlDocument xmlDoc = WindowsAuthenticationHelper.CreateXmlDocument();
                xmlDoc.LoadXml(xml);
                structure.Clear();
                XmlElement root = (XmlElement)xmlDoc.SelectSingleNode("Item");

                StructureItem item = new StructureItem(structure);
                structure.root = item;

                item.InitItem(root);
                item.AddChildItemsRecursive(root);

                structure.recalculateSize = true;
                structure.Refresh();
            }
            catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
        }

        public IStructureItemComIncoming SetRootItem(string label)
        {
            try
            {
                return structure.SetRootItem(label);
            }
            catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
        }
        
        public IStructureItemComIncoming GetRootItem()
        {
            try
            {
                return this.structure.root;
            }
            catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
        }

        /// <summary>
        /// Returns the most recent pruned item, which is the last entry of prunes, and falls back
        /// to root when nothing is pruned. The drag and hit-test code below uses the same choice as
        /// its starting node.
        /// </summary>
        public IStructureItemComIncoming GetPruneItem()
        {
            try
            {
                return this.structure.prunes.Count > 0 ?
                       this.structure.prunes[this.structure.prunes.Count - 1] :
                       this.structure.root;
            }
            catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
        }

        /// <summary>
        /// The public overload returns the concrete StructureItem. The explicit interface version
        /// below returns the same object typed for COM.
        /// </summary>
        public StructureItem GetItem(string id)
        {
            try
            {
                return structure.GetItem(id);
            }
            catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
        }

        IStructureItemComIncoming IStructureComIncoming.GetItem(string id)
        {
            try
            {
                return GetItem(id);
            }
            catch (Exception ex) { UnhandledErrorHandler.HandleException(ex); throw; }
        }

        private static string StripFileName(string Path)
        {
            string _Path = Path;
            int I = Path.LastIndexOfAny(new char[] { '/', '\\' });
            if (I > -1) _Path = Path.Substring(0, I + 1);
            return _Path;
        }

        /// <summary>
        /// Uses only AbsolutePath, so the scheme, host and query of p4 are dropped before the image
        /// is loaded.
        /// </summary>
        public Image GetImage(Uri p4)
        {
            if (p4 == null)
            {
                throw new ArgumentNullException("p4");
            }
            return InternalUtils.GetImageA(p4.AbsolutePath);
        }

        public Image GetImage(String p4)
        {
            if (p4 == null)
            {
                throw new ArgumentNullException("p4");
            }
            else
            {
                int index = p4.IndexOfAny(new char[] { '/', '\\' });
                string temp = BaseUri.AbsoluteUri + p4.Substring(index + 1, p4.Length - (index + 1));
                return InternalUtils.GetImageA(temp);
            }

        }

        public Image GetImage(Uri p5, String p6)
        {
            if (p5 == null)
            {
                throw new ArgumentNullException("p5");
            }
            // Plain string concatenation, so p6 must supply its own leading separator if p5's path
            // does not end with one.
            Bitmap bitmap = new Bitmap(p5.AbsolutePath + p6);
            return bitmap;
        }

        public bool IsActive()
        {
            return isActiveVar;
        }
        #endregion methods

        #region private methods
        private void InitializeComponent()
        {
            this.BackColor = StructureProperties.bgcolor;
            this.Location = new System.Drawing.Point(0, 56);
            this.Name = "StructureContainer";
        }

        /// <summary>
        /// Init must run before Start, because Start calls into the structure that Init creates.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            Init();
            Start();
        }

        protected override void OnDragEnter(DragEventArgs drgevent)
        {
            // Handlers of the base DragEnter event see a DataObjectWrapper instead of the raw
            // data. The effect they set on the wrapper args is copied back to the original args so
            // the drag source receives it.
            DragEventArgs wrapperEventArgs = new DragEventArgs (
                new DataObjectWrapper(drgevent, this),
                drgevent.KeyState,
                drgevent.X,
                drgevent.Y,
                drgevent.AllowedEffect,
                drgevent.Effect);

            base.OnDragEnter(wrapperEventArgs);
            drgevent.Effect = wrapperEventArgs.Effect;
        }

        protected override void OnDragDrop(DragEventArgs drgevent)
        {
            // Subtracting AutoScrollPosition, which is zero or negative, converts the position to
            // unscrolled content coordinates. Example: with AutoScrollPosition.Y = -120, a drop at
            // Y 400 is tested at Y 520 before PointToClient.
            Point p = new Point(drgevent.X - this.structure.AutoScrollPosition.X, drgevent.Y - this.structure.AutoScrollPosition.Y);
            
            // The drop is re-raised only when it lands on a node. Otherwise the base DragDrop
            // never fires and the effect stays unchanged.
            if (MouseOverItem(this.PointToClient(p)))
            {
                DragEventArgs wrapperEventArgs = new DragEventArgs (
                    new DataObjectWrapper(drgevent, this),
                    drgevent.KeyState,
                    drgevent.X,
                    drgevent.Y,
                    drgevent.AllowedEffect,
                    drgevent.Effect);

                base.OnDragDrop(wrapperEventArgs);
                drgevent.Effect = wrapperEventArgs.Effect;
            }
        }

        protected override void OnDragOver(DragEventArgs drgevent)
        {
            DragEventArgs wrapperEventArgs = new DragEventArgs (
                new DataObjectWrapper(drgevent, this),
                drgevent.KeyState,
                drgevent.X,
                drgevent.Y,
                drgevent.AllowedEffect,
                drgevent.Effect);

            base.OnDragOver(wrapperEventArgs);
            drgevent.Effect = wrapperEventArgs.Effect;

            StructureItem baseItem = this.structure.prunes.Count > 0 ?
                                     this.structure.prunes[this.structure.prunes.Count - 1] :
                                     this.structure.root;

            // Uses the same scroll adjustment as OnDragDrop, so hit testing matches the scrolled
            // view.
            Point p = this.PointToClient(new Point(drgevent.X - this.structure.AutoScrollPosition.X, drgevent.Y - this.structure.AutoScrollPosition.Y));
            StructureItem hoverItem = this.structure.GetNodeAt(baseItem, p);

            // A delayed open is scheduled only while hovering the open marker of a closed node or
            // the prune marker of a pruned node. Any other position cancels the pending id.
            if ((hoverItem != null) && ((hoverItem.IsOpenPoint(ref p) && !hoverItem.opened) || (hoverItem.IsPrunePoint(ref p) && hoverItem.pruned)))
            {
                string hoverNodeId = hoverItem.GetId();
                // The timer restarts only when the hovered node changes. Resting on one marker
                // lets the full delay elapse, while moving to another marker starts the count
                // again.
                if (hoverNodeId != this.currentDragOverNodeId)
                {
                    this.currentDragOverNodeId = hoverNodeId;
                    Timer timer = this.ExpandNodeTimer;

                    timer.Stop();
                    timer.Interval = ExpandCategoryDelay;
                    timer.Start();
                }
            }
            else
            {
                this.currentDragOverNodeId = "";
            }
        }

        /// <summary>
        /// Clearing the id makes any pending tick a no-op, so leaving the control never opens a
        /// node.
        /// </summary>
        protected override void OnDragLeave(EventArgs e)
        {
            this.currentDragOverNodeId = "";
            base.OnDragLeave(e);
        }

        private bool MouseOverItem(Point mouseCoordinate)
        {
            StructureItem entryItem = this.structure.prunes.Count > 0 ?
                                      this.structure.prunes[this.structure.prunes.Count - 1] :
                                      this.structure.root;
            return (this.structure.GetNodeAt(entryItem, mouseCoordinate) != null);
        }

        /// <summary>
        /// Unlike the drag handlers, this applies no scroll or screen-to-client conversion, so
        /// callers must pass client coordinates.
        /// </summary>
        internal StructureItem GetNodeAt(Point p)
        {
            StructureItem entryItem = this.structure.prunes.Count > 0 ? this.structure.prunes[this.structure.prunes.Count - 1] : structure.root;
            return this.structure.GetNodeAt(entryItem, p);
        }

        /// <summary>
        /// Looks the node up again by id, because it may be gone by the time the timer fires. A
        /// closed node is opened, raising OnOpenItem, before a pruned state is considered. A pruned
        /// node is removed from prunes so it no longer acts as the display root. Refresh runs only
        /// when something actually changed.
        /// </summary>
        private void DoOpenItem()
        {
            StructureItem item = this.structure.GetItem(this.currentDragOverNodeId);
            if (item != null)
            {
                if (!item.opened || item.pruned)
                {
                    if (!item.opened)
                    {
                        this.structure.OnOpenItem(item);
                        item.opened = !item.opened;
                    }
                    else if (item.pruned)
                    {
                        this.structure.prunes.Remove(item);
                        item.pruned = !item.pruned;
                    }

                    this.structure.Refresh();
                }
            }
        }

        /// <summary>
        /// The timer is disposed first so no tick can reach a disposed structure. Stop then marks
        /// the control inactive.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if( disposing )
            {
                if(_expandNodeTimer != null)
                {
                    _expandNodeTimer.Dispose();
                    _expandNodeTimer = null;
                }
                
                Stop();
            }
            base.Dispose(disposing);
        }
        #endregion private methods

        #region user function dispatchers
        internal void StructureLoad()
        {
            if (StructureOnLoad != null)
            {
                StructureOnLoad();
            }
        }

        internal void StructureMenuClick(string text, StructureItem structureItem)
        {
            if (StructureOnMenuClick != null)
            {
                StructureOnMenuClick(text, structureItem);
            }
        }

        /// <summary>
        /// The Point is wrapped in a PointWrapper so the handler receives the COM-facing interface.
        /// </summary>
        internal void StructureClick(Point WhereClicked)
        {
            if (StructureOnClick != null)
            {
                StructureOnClick(new PointWrapper(WhereClicked));
            }
        }

        internal void StructureDoubleClick(StructureItem structureItem)
        {
            if (StructureOnDbClick != null)
            {
                StructureOnDbClick(structureItem);
            }
        }

        internal bool StructureShowMenu(Point WhereClicked, StructureItem structureItem)
        {
            // Returns false when no handler is attached; otherwise it returns the handler's
            // answer.
            return (StructureOnMenuShow != null) && StructureOnMenuShow(new PointWrapper(WhereClicked), structureItem);
        }

        /// <summary>
        /// par[0] is the int mode, par[1] the item, and an optional par[2] the confirmed value.
        /// Example: StructureNameEdit(1, item) passes null as the confirmed value.
        /// isPerformDelegate is true only for the duration of the handler call, and the method
        /// returns a boxed false when no handler is attached.
        /// </summary>
        internal object StructureNameEdit(params object [] par)
        {
            if (StructureOnNameEdit != null)
            {
                isPerformDelegate = true;
                object retVal = StructureOnNameEdit((int)par[0], (IStructureItemComIncoming)par[1], par.Length == 2 ? null : par[2]);
                isPerformDelegate = false;
                return retVal;
            }
            return false;
        }

        internal void StructureOpenItem(StructureItem structureItem)
        {
            if (StructureOnOpenItem != null)
            {
                StructureOnOpenItem(structureItem);
            }
        }
        #endregion user function dispatchers
    }
}
