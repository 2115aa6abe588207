/*
 * A Windows Forms user control, visible to COM, that reads a project description from XML and
 * builds a project model, a tree grid and a Gantt chart from it. It can also print the grid and
 * the chart side by side across pages. Load resets all state and reads colors, fonts, date formats
 * and column titles from the /project node. It then walks the nested wbs and task elements,
 * resolves the predecessor strings, builds the tree grid from the table element, and finally
 * creates the chart and lays out the controls. Grid events are passed on to this control's public
 * events, and grid scrolling or node expansion keeps the chart in step. For printing, BeginPrint
 * computes a grid of pages, and each PrintPage draws the slices of tree grid, splitter and chart
 * that fall on that page.
 */
namespace Aras.Client.Controls
{
    using System;
    using System.Globalization;
    using System.Windows.Forms;
    using System.Collections;
    using System.Drawing;
    using System.Text.RegularExpressions;
    using System.Xml;
    using System.Drawing.Printing;
    using Aras.Diagnostics;
    using Aras.Net;
    using Aras.Printing;
    using System.Collections.Generic;

    [System.Runtime.InteropServices.ComVisible(true)]
    [System.Runtime.InteropServices.ComSourceInterfaces(typeof(IProjectTreeComEvents))]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class ProjectTree : UserControl, IProjectTreeComIncoming, IPrintable
    {
        private const string default_input_date_format = "MM/dd/yy";
        private const string default_display_date_format = "MM/dd/yy";
        /// <summary>
        /// Eight comma-separated titles; Load falls back to this whole list when the titles in the
        /// XML do not give the expected count.
        /// </summary>
        private const string default_column_titles = "Task,N,Pred,Assigned,Start Date,End Date,Duration,Progress";
        /// <summary>
        /// Must equal the number of titles in default_column_titles, because Load compares the
        /// count returned by GetColumnTitles against it.
        /// </summary>
        private const int default_column_titles_size = 8;
        private const string icon_wbs = "icons/Project/16x16_WBS.gif";
        private const string icon_activity = "icons/Project/16x16_Activity.gif";
        private const string icon_milestone = "icons/Project/16x16_Milestone.gif";
        /// <summary>
        /// Width in pixels of the splitter between tree and chart; the splitter uses it for its own
        /// width, and the print code uses it to offset the chart slice that follows the grid.
        /// </summary>
        private const int splitterWidth = 9;

        public ProjectTree()
        {
        }

        /// <summary>
        /// Runs once for the type before first use, so the thread exception handler and visual
        /// styles are in place before any instance is built.
        /// </summary>
        static ProjectTree()
        {
            UnhandledErrorHandler.AttachThreadExceptionHandler();
            Application.EnableVisualStyles();
        }

        /// <summary>
        /// Backing delegate for OnStart; the explicit accessors keep it in this field so OnLoad can
        /// test it for null and invoke it directly.
        /// </summary>
        private event OnStartHandler onStart;
        public event OnStartHandler OnStart
        {
            add { onStart = (OnStartHandler)System.Delegate.Combine(onStart, value); }
            remove { onStart = (OnStartHandler)System.Delegate.Remove(onStart, value); }
        }

        /// <summary>
        /// Backing fields for the four grid events; the handlers that CreateTree subscribes on the
        /// tree grid invoke these when the grid raises the matching event.
        /// </summary>
        private event GridContainer.GridClickDelegate gridClick;
        public event GridContainer.GridClickDelegate GridClick
        {
            add { gridClick = (GridContainer.GridClickDelegate)System.Delegate.Combine(gridClick, value); }
            remove { gridClick = (GridContainer.GridClickDelegate)System.Delegate.Remove(gridClick, value); }
        }

        private event GridContainer.GridEditCellDelegate gridEditCell;
        public event GridContainer.GridEditCellDelegate GridEditCell
        {
            add { gridEditCell = (GridContainer.GridEditCellDelegate)System.Delegate.Combine(gridEditCell, value); }
            remove { gridEditCell = (GridContainer.GridEditCellDelegate)System.Delegate.Remove(gridEditCell, value); }
        }

        private event GridContainer.GridMenuClickDelegate gridMenuClick;
        public event GridContainer.GridMenuClickDelegate GridMenuClick
        {
            add { gridMenuClick = (GridContainer.GridMenuClickDelegate)System.Delegate.Combine(gridMenuClick, value); }
            remove { gridMenuClick = (GridContainer.GridMenuClickDelegate)System.Delegate.Remove(gridMenuClick, value); }
        }

        private event GridContainer.GridMenuInitDelegate gridMenuInit;
        public event GridContainer.GridMenuInitDelegate GridMenuInit
        {
            add { gridMenuInit = (GridContainer.GridMenuInitDelegate)System.Delegate.Combine(gridMenuInit, value); }
            remove { gridMenuInit = (GridContainer.GridMenuInitDelegate)System.Delegate.Remove(gridMenuInit, value); }
        }

        /// <summary>
        /// Holds either XML text or a relative URL; OnLoad passes it to Load when it is non-empty,
        /// but setting it afterwards only stores the value and does not reload.
        /// </summary>
        private string XMLVar;
        public string XML
        {
            get { return XMLVar; }
            set { XMLVar = value; }
        }

        /// <summary>
        /// Column separator placed between a task's cell values by PopulateSubTasks; defaults to a
        /// vertical bar.
        /// </summary>
        private string DELIMVar = "|";
        public string DELIM
        {
            get { return DELIMVar; }
            set { DELIMVar = value; }
        }

        /// <summary>
        /// Date pattern GetDateTimeNodeValue uses for task start and end dates; Load resets it to
        /// the default before each parse and then reads input-date-format.
        /// </summary>
        private string input_date_format = default_input_date_format;

        #region Load
        public void Load(string xml)
        {
            try
            {
                // Clears the old model and child controls first, so a null, empty or rootless
                // input leaves an empty control rather than stale views.
                project = null;
                ganttchart = null;
                treegrid = null;
                input_date_format = default_input_date_format;
                this.Controls.Clear();

                if (xml == null || xml.Length == 0) return;

                XmlDocument doc = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();

                // Text starting with '<' is parsed as inline XML; anything else is treated as a
                // path resolved against the application base URI and loaded from there.
                if (xml.StartsWith("<"))
                {
                    // With no resolver, LoadXml does not fetch external DTDs or entities
                    // referenced by the inline text.
                    doc.XmlResolver = null;
                    doc.LoadXml(xml);
                }
                else
                {
                    //In 2008 xml param can be a url. It is bad, but we must support it. See IR-052865.
                    string url = new Uri(InternalUtils.ApplicationBaseUri, xml).AbsoluteUri;
                    doc.Load(url);
                }

                // Only a root element named project is accepted; any other root returns with the
                // control left empty and no error.
                XmlNode project_node = doc.SelectSingleNode("/project");
                if (project_node == null) return;

                // Read before any task is parsed so that LoadSubTask converts start and end dates
                // with this document's own pattern.
                input_date_format = GetNodeValue(project_node, "input-date-format", default_input_date_format);

                project = new Project();

                // The project exists by now, so SetDelta passes the time scale to it; ganttchart
                // is still null here, so the chart update and SetupHeaderHeight are skipped.
                SetDelta(GetNodeValue(project_node, "delta"));

                // Each color element falls back to its default when missing or blank; other text
                // is converted by InternalUtils.StringToColor.
                Color color_bg = GetColorNodeValue(project_node, "bg-color", Color.White);
                project.SetBackgroundColor(ref color_bg);

                Color color = GetColorNodeValue(project_node, "color", Color.DarkGray);
                project.SetColor(ref color);

                Color color_grid = GetColorNodeValue(project_node, "grid-color", Color.DarkGray);
                project.SetGridColor(ref color_grid);

                Color color_weekend = GetColorNodeValue(project_node, "week-color", Color.LightGray);
                project.SetWeekendColor(ref color_weekend);

                Color color_dependency = GetColorNodeValue(project_node, "dependency-color", Color.Blue);
                project.SetDependencyColor(ref color_dependency);

                Color color_bar = GetColorNodeValue(project_node, "bar-color", Color.DarkGray);
                project.SetBarColor(ref color_bar);

                Color color_progress = GetColorNodeValue(project_node, "progress-color", Color.Blue);
                project.SetProgressColor(color_progress);

                project.SetFont(GetFontNodeValue(project_node, "font"));

                this.BackColor = project.GetBackgroundColor();

                project.SetCalendarFont(GetFontNodeValue(project_node, "calendar-font"));

                string str = GetNodeValue(project_node, "display-date-format", default_display_date_format);
                project.SetCalendarFormat(str);

                Color color_calendar = GetColorNodeValue(project_node, "calendar-color", Color.Black);
                project.SetCalendarColor(ref color_calendar);

                str = GetNodeValue(project_node, "column-titles", default_column_titles);
                project.SetColumnTitles(str);

                // If the supplied titles do not give exactly eight entries, the default list
                // replaces them so the grid keeps its eight columns.
                if (project.GetColumnTitles().Length != default_column_titles_size)
                {
                    project.SetColumnTitles(default_column_titles);
                }

                // Order matters: all tasks must exist before LoadPredecessors turns task numbers
                // into tasks, and InitializeComponent and SetupHeaderHeight need both treegrid and
                // ganttchart to be set.
                LoadSubWbs(project_node, null);
                LoadPredecessors(project.GetAllWbs());
                // The project must contain a table element, because CreateTree reads its OuterXml.
                CreateTree((XmlElement)(project_node.SelectSingleNode("table")));

                ganttchart = new GanttChart(this);

                InitializeComponent();
            }
            catch (Exception e)
            {
                // Errors go to the shared handler and are then rethrown, so callers still see the
                // failure.
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }
        #endregion

        #region create and fill tree container

        //id delimiter in tree container
        private string id_delim = ",";

        /// <summary>
        /// Wraps the grid's visible ids in the delimiter on both ends; for example, grid ids '3,7'
        /// give ',3,7,', so a search for ',7,' cannot match an id such as 17.
        /// </summary>
        public string GetVisibleItemsIds()
        {
            return id_delim + treegrid.GetVisibleItemIDs(id_delim) + id_delim;
        }
        internal TreeGridContainer TreeGrid
        {
            get { return treegrid; }
        }

        internal GanttChart GanttChart
        {
            get { return ganttchart; }
        }

        /// <summary>
        /// Splitting ',3,7,' gives four parts; subtracting the empty first and last parts leaves 2.
        /// </summary>
        internal int GetVisibleItemsCount()
        {
            string visibleItems = GetVisibleItemsIds();
            string[] items = visibleItems.Split(id_delim[0]);
            return items.Length - 2;
        }

        /// <summary>
        /// visibleItems is expected to be the string from GetVisibleItemsIds; a null argument
        /// throws ArgumentNullException.
        /// </summary>
        public bool IsWbsVisible(string visibleItems, Wbs wbs)
        {
            if (visibleItems == null) throw new ArgumentNullException("visibleItems");
            string wbsStr = id_delim + rowId4Wbs(wbs) + id_delim;
            return visibleItems.IndexOf(wbsStr) > -1;
        }

        public bool IsTaskVisible(string visibleItems, Task t)
        {
            if (visibleItems == null) throw new ArgumentNullException("visibleItems");
            string taskStr = id_delim + rowId4Task(t) + id_delim;
            return visibleItems.IndexOf(taskStr) > -1;
        }

    #endregion
    #region display

        /// <summary>
        /// Model built by Load; it stays null until a load reaches a project root.
        /// </summary>
        Project project;
        TreeContainer tree_container;
        /// <summary>
        /// Created by CreateTree during Load; GetVisibleItemsIds, VScrollTo, ExpandAll, CollapseAll
        /// and printing use it directly, so Load must have succeeded first.
        /// </summary>
        TreeGridContainer treegrid;
        /// <summary>
        /// Created in Load after the tree grid; SetDelta, SetupHeaderHeight and GridChanged test it
        /// for null before use.
        /// </summary>
        GanttChart ganttchart;
        /// <summary>
        /// Created in InitializeComponent; printing calls its DoPaint directly to draw the
        /// separator.
        /// </summary>
        ProjectSplitter splitter;


        /// <summary>
        /// Maps a scale name, trimmed and case-insensitive, to Times_Fields: day, week, month,
        /// quarter or year. A blank value becomes day without a message; an unknown value becomes
        /// day and writes a note to standard error. The result goes to whichever of project and
        /// chart exist, and the header height is then recomputed.
        /// </summary>
        public void SetDelta(string value)
        {
            try
            {
                if (value == null || value.Trim().Length == 0)
                {
                    value = "day";
                }
                // The invariant culture makes ' WEEK ' match 'week' whatever the current culture's
                // casing rules are.
                value = value.Trim().ToLower(CultureInfo.InvariantCulture);
                Times_Fields delta = Times_Fields.DAY;
                if (value == "day")
                {
                    delta = Times_Fields.DAY;
                }
                else if (value == "week")
                {
                    delta = Times_Fields.WEEK;
                }
                else if (value == "month")
                {
                    delta = Times_Fields.MONTH;
                }
                else if (value == "quarter")
                {
                    delta = Times_Fields.QUARTER;
                }
                else if (value == "year")
                {
                    delta = Times_Fields.YEAR;
                }
                else
                {
                    delta = Times_Fields.DAY;
                    System.Console.Error.WriteLine("setDelta: \"" + value + "\" is not supported. Defaults to \"day\".");
                }
                if (project != null)
                {
                    project.SetDelta(delta);
                }
                if (ganttchart != null)
                {
                    ganttchart.SetDelta(delta);
                }
                SetupHeaderHeight();
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        public Project GetProject()
        {
            return project;
        }

        /// <summary>
        /// Pads the tree side so grid rows line up with chart rows. The header strip gets the chart
        /// header height minus the grid header height; for example, 40 and 18 give 22, and a taller
        /// grid header gives 0. Does nothing while no chart exists.
        /// </summary>
        private void SetupHeaderHeight()
        {
            if (ganttchart == null) return;
            int height = ganttchart.HeaderHeight - treegrid.HeaderHeight;
            if (height < 0) height = 0;
            tree_container.SetHeaderHeight(height);
        }

        /// <summary>
        /// Adds the chart with Fill first, then the splitter and the tree container docked Left.
        /// WinForms docks the last-added control first, so the tree container takes the leftmost
        /// place, the splitter sits to its right and the chart fills the rest. The tree container
        /// starts at half the control's width. SetupHeaderHeight runs only after tree_container
        /// exists, because it writes to it. The control is marked opaque.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();

            splitter = new ProjectSplitter();

            ganttchart.Dock = DockStyle.Fill;
            this.Controls.Add(ganttchart);

            splitter.Dock = DockStyle.Left;
            this.Controls.Add(splitter);

            //to add control at runtime Controls should be added to container requering this

            tree_container = new TreeContainer(treegrid);

            this.Controls.Add(tree_container);
            tree_container.Width = this.Width / 2;//this is because of in mono width is 0

            SetupHeaderHeight();

            this.SetStyle(ControlStyles.Opaque, true);
            this.ResumeLayout();
        }

        /// <summary>
        /// Builds the tree grid from the table element's markup and subscribes the handlers that
        /// pass grid events on. Open and close both go to GridChanged, and vertical scrolling
        /// shifts the chart. RowsCount is reset here, and the populate methods increase it.
        /// </summary>
        private void CreateTree(XmlElement tableElement)
        {
            treegrid = new TreeGridContainer();
            treegrid.InitXML(tableElement.OuterXml);
            treegrid.GridClick += new GridContainer.GridClickDelegate(treegrid_GridClick);
            treegrid.GridEditCell += new GridContainer.GridEditCellDelegate(treegrid_GridEditCell);
            treegrid.GridMenuClick += new GridContainer.GridMenuClickDelegate(treegrid_GridMenuClick);
            treegrid.GridMenuInit += new GridContainer.GridMenuInitDelegate(treegrid_GridMenuInit);
            treegrid.TreeGridOpenNode += new TreeGridContainer.TreeGridOpenNodeDelegate(treegrid_TreeGridOpenCloseNode);
            treegrid.TreeGridCloseNode += new TreeGridContainer.TreeGridCloseNodeDelegate(treegrid_TreeGridOpenCloseNode);

            treegrid.GridVScroll += new GridContainer.GridVScrollDelegate(treegrid_GridVScroll);

            RowsCount = 0;
        }

        /// <summary>
        /// Shifts the chart by the negative of the grid's scroll offset so chart rows stay level
        /// with grid rows; for example, scrolling the grid to 120 sets the shift to -120.
        /// </summary>
        void treegrid_GridVScroll(int y)
        {
           ganttchart.VerticalShift = -y;
        }

        /// <summary>
        /// Returns the inner text of the first node that matches the XPath relative to CurrentNode,
        /// or null when nothing matches; an empty element gives an empty string, not null.
        /// </summary>
        string GetNodeValue(XmlNode CurrentNode, string NodeName)
        {
            XmlNode CurrentNodeEx = CurrentNode.SelectSingleNode(NodeName);
            if (CurrentNodeEx == null) return null;
            return CurrentNodeEx.InnerText;
        }

        /// <summary>
        /// Treats a missing node and empty text alike and returns the default for both;
        /// whitespace-only text is returned unchanged.
        /// </summary>
        string GetNodeValue(XmlNode CurerntNode, string NodeName, string DefaultValue)
        {
            string value = GetNodeValue(CurerntNode, NodeName);
            if (value == null || value.Length == 0) value = DefaultValue;
            return value;
        }

        /// <summary>
        /// Unlike the string overload, whitespace-only text here also falls back to the default
        /// color.
        /// </summary>
        Color GetColorNodeValue(XmlNode CurerntNode, string NodeName, Color DefaultColor)
        {
            string sz = GetNodeValue(CurerntNode, NodeName);
            if (sz == null || sz.Trim().Length == 0) return DefaultColor;
            return InternalUtils.StringToColor(sz);
        }

        /// <summary>
        /// Builds a font from a child element. The XPath unions let family, size, bold and italic
        /// each be given as an attribute or as a child element. A missing element gives 8-point
        /// regular Helvetica. Size must parse as an integer or int.Parse throws, and bold or italic
        /// is set only for the exact text '1'.
        /// </summary>
        Font GetFontNodeValue(XmlNode CurrentNode, string NodeName)
        {
            string familyName = "Helvetica";
            int size = 8;
            FontStyle style = FontStyle.Regular;

            XmlNode fontNode = CurrentNode.SelectSingleNode(NodeName);
            if (fontNode != null)
            {
                familyName = GetNodeValue(fontNode, "@family | family", "Helvetica");
                string s = GetNodeValue(fontNode, "@size | size", (8).ToString());
                size = int.Parse(s);

                s = GetNodeValue(fontNode, "@bold | bold", "0");
                if (s == "1") style |= FontStyle.Bold;
                s = GetNodeValue(fontNode, "@italic | italic", "0");
                if (s == "1") style |= FontStyle.Italic;
            }
            return new Font(familyName, size, style);
        }

        /// <summary>
        /// Parses with the current input_date_format; callers check for blank text first and use
        /// GanttChart.DateTimeNull instead when the text is blank.
        /// </summary>
        DateTime GetDateTimeNodeValue(XmlNode CurrentNode, string NodeName)
        {
            string szDate = GetNodeValue(CurrentNode, NodeName);
            return InternalUtils.String2DateTimeJ(szDate, input_date_format);
        }

        /// <summary>
        /// Counts wbs rows, task rows and deliverable rows while the tree is walked; CreateTree
        /// resets it to zero.
        /// </summary>
        int RowsCount;

        /// <summary>
        /// Walks the wbs list depth first. Each wbs counts one row, then its top-level tasks are
        /// handed to PopulateSubTasks, then its sub-wbs list is walked the same way.
        /// </summary>
        void PopulateTree(ArrayList allWbs, string pid)
        {
            int nWbs = allWbs.Count;
            for (int i = 0; i < nWbs; ++i)
            {
                Wbs w = (Wbs)allWbs[i];

                string wbsId = rowId4Wbs(w);
                RowsCount++;
                ArrayList tasks = w.GetTasks();
                int nTasks = tasks.Count;
                for (int j = 0; j < nTasks; ++j)
                {
                    Task t = (Task)tasks[j];
                    // Tasks that have a parent are reached through their parent's
                    // PopulateSubTasks, so starting only from root tasks counts each task once.
                    if (t.GetParentTask() == null)
                        PopulateSubTasks(t, wbsId);
                }
                PopulateTree(w.GetSubWbs(), wbsId);
            }
        }

        //Utility functions

        private string rowId4Wbs(Aras.Client.Controls.Wbs wbs)
        {
            // Tree grid row ids are the model ids themselves, so the visibility checks look for
            // the model id directly.
            return wbs.GetId();
        }

        private string rowId4Task(Task t)
        {
            return t.GetId();
        }

        /// <summary>
        /// Deliverable rows use the task id with a 'D:' prefix; for example, task '42' gives
        /// 'D:42', which differs from the task's own row id.
        /// </summary>
        private string rowId4TaskDeliverable(Task t)
        {
            return "D:" + rowId4Task(t);
        }

        //To fill tree container with empty data
        private string sp(string val){
            // Null or empty cell values become a single space, so a joined row keeps a value in
            // every column position.
            if (val == null || val.Length == 0) return " ";
            return val;
        }

        /// <summary>
        /// Joins a task's cells in column-title order: name, number, predecessor, assigned, start,
        /// end, working duration and progress, with DateTimeNull dates shown as a space. It then
        /// counts the task row, adds one more row when the task has a deliverable, and recurses
        /// into the child tasks.
        /// </summary>
        void PopulateSubTasks(Task x, string pid)
        {
            string szTask = x.GetName() + DELIMVar + sp(x.GetNum()) + DELIMVar + sp(x.GetPredecessor()) + DELIMVar + sp(x.GetAssigned()) + DELIMVar +
              (x.GetStartDate() == GanttChart.DateTimeNull ? " " : project.FormatDate(x.GetStartDate())) + 
              DELIMVar + (x.GetEndDate() == GanttChart.DateTimeNull ? " " : project.FormatDate(x.GetEndDate())) + 
              DELIMVar + x.GetWorkingDuration() + 
              DELIMVar + x.GetPercent();

            string szId = rowId4Task(x);
            RowsCount++;
            szTask = x.GetDeliverable();
            if (szTask != null) RowsCount++;
            int cTasks = x.GetChildTaskCount();
            for (int i = 0; i < cTasks; ++i)
            {
                Task t = x.GetChildTask(i);
                PopulateSubTasks(t, szId);
            }
        }
        #endregion
        #region load xml project
        /// <summary>
        /// Reads the child elements recursively. A wbs directly under the project is created on the
        /// project, a nested wbs under its parent, and each task goes to the enclosing wbs.
        /// Elements with other names are skipped. Tasks are expected inside a wbs element, since
        /// LoadSubTask creates the task on the wbs it receives.
        /// </summary>
        void LoadSubWbs(XmlNode CurrentNode, Wbs ParentWbs)
        {
            foreach (XmlNode N in CurrentNode.ChildNodes)
            {
                if (N.Name == "wbs")
                {
                    string szId = ((XmlElement)N).GetAttribute("id");
                    string szLabel = GetNodeValue(N, "label");
                    Wbs w = (ParentWbs == null) ? project.CreateWbs(szId, szLabel) : ParentWbs.AddSubWbs(szId, szLabel);
                    LoadSubWbs(N, w);
                }
                else if (N.Name == "task")
                {
                    LoadSubTask(ParentWbs, N);
                }
            }
        }

        /// <summary>
        /// Reads one task element into a new task on the given wbs. Start and end dates are
        /// optional and become DateTimeNull when blank. Duration, working-duration, progress and
        /// is_milestone default to 0 and must parse as integers, and a negative duration throws
        /// ArgumentException naming the task id.
        /// </summary>
        void LoadSubTask(Wbs wbs, XmlNode TaskNode)
        {
            int id = 0;
            string szId = ((XmlElement)TaskNode).GetAttribute("id");

            DateTime dtStart = GanttChart.DateTimeNull;
            string szStart = GetNodeValue(TaskNode, "start-date");
            if (szStart != null && szStart.Trim().Length > 0)
            {
                dtStart = GetDateTimeNodeValue(TaskNode, "start-date");
            }
            DateTime dtEnd = GanttChart.DateTimeNull;
            szStart = GetNodeValue(TaskNode, "end-date");
            if (szStart != null && szStart.Trim().Length > 0)
            {
                dtEnd = GetDateTimeNodeValue(TaskNode, "end-date");
            }
            szStart = GetNodeValue(TaskNode, "duration", "0");
            int dur = int.Parse(szStart);
            if (dur < 0)
            {
                throw new ArgumentException("Invalid value is specified for Task \"" + szId + "\"", "duration");
            }
            szStart = GetNodeValue(TaskNode, "working-duration", "0");
            int workingDuration = int.Parse(szStart);
            string szLabel = GetNodeValue(TaskNode, "label", "Task " + id);
            szStart = GetNodeValue(TaskNode, "progress", "0");
            int done = int.Parse(szStart);
            szStart = GetNodeValue(TaskNode, "is_milestone", "0");
            int is_milestone = int.Parse(szStart);
            string predecessor = GetNodeValue(TaskNode, "predecessor", "");
            string assigned = GetNodeValue(TaskNode, "assigned", " ");
            string num = GetNodeValue(TaskNode, "num", " ");

            Font label_font = GetFontNodeValue(TaskNode, "label-font");

            // Color.Empty is passed for any per-task color whose element is missing or blank.
            Color label_color = GetColorNodeValue(TaskNode, "label-color", Color.Empty);
            Color bar_color = GetColorNodeValue(TaskNode, "bar-color", Color.Empty);
            Color progress_color = GetColorNodeValue(TaskNode, "progress-color", Color.Empty);

            Task t = wbs.CreateTask(szId, szLabel, ref dtStart, ref dtEnd, dur);
            t.SetIndex(-1);

            t.SetLabelFont(label_font);
            t.SetLabelColor(label_color);
            t.SetBarColor(bar_color);
            t.SetProgressColor(progress_color);
            t.SetPercent(done);
            // A negative working duration is not applied, so the task keeps whatever CreateTask
            // gave it.
            if (workingDuration >= 0) t.SetWorkingDuration(workingDuration);

            t.SetPredecessor(predecessor);
            t.SetNum(num);
            t.SetAssigned(assigned);
            t.SetIsMilestone(is_milestone);
            id++;
        }

        /// <summary>
        /// Runs after every task exists, because each predecessor names another task by number
        /// through project.GetTaskByNumber. Each comma-separated entry is a number, optionally
        /// followed by SS, SF, FS or FF and a signed offset, such as '12FS+3' or '7'; with no type,
        /// finish-to-start is used. An entry that does not match throws
        /// InvalidPredecessorException, which aborts Load. Sub-wbs lists are handled recursively.
        /// </summary>
        void LoadPredecessors(ArrayList Wbses)
        {
            foreach (Wbs wbs in Wbses)
            {
                foreach (Task t in wbs.GetTasks())
                {
                    string dependencyData = t.GetPredecessor();
                    if (!String.IsNullOrEmpty(dependencyData))
                    {
                        // The pattern allows no spaces, so '3, 4' splits into '3' and ' 4', and
                        // the second entry fails and throws.
                        Regex re = new Regex(@"^([0-9]+)(SS|SF|FS|FF)?((\+|\-)[0-9]+)?$");
                        string[] dependencies = dependencyData.Split(',');
                        foreach (string dependency in dependencies)
                        {
                            Match m = re.Match(dependency);
                            if (m.Success)
                            {
                                // Convert.ToInt32 throws OverflowException for a digit string
                                // beyond the int range, even though the pattern matched.
                                int number = Convert.ToInt32(m.Groups[1].Value);
                                Task refTask = project.GetTaskByNumber(number);
                                string type = m.Groups[2].Value;
                                switch (type)
                                {
                                    case "FS":
                                        //Default type
                                        t.appendPredecessor(Predecessor.Type.FinishToStart, refTask);
                                        break;
                                    case "SS":
                                        t.appendPredecessor(Predecessor.Type.StartToStart, refTask);
                                        break;
                                    case "SF":
                                        t.appendPredecessor(Predecessor.Type.StartToFinish, refTask);
                                        break;
                                    case "FF":
                                        t.appendPredecessor(Predecessor.Type.FinishToFinish, refTask);
                                        break;
                                    default:
                                        t.appendPredecessor(Predecessor.Type.FinishToStart, refTask);
                                        break;
                                }
                            }
                            else
                            {
                                throw new InvalidPredecessorException("Invalid predecessor format: \"" + dependency + "\"");
                            }
                        }
                    }
                }

                LoadPredecessors(wbs.GetSubWbs());
            }
        }

        #endregion
        #region events
        /// <summary>
        /// Opening or closing a node changes which rows are shown, so the chart is resized and
        /// redrawn to match.
        /// </summary>
        void treegrid_TreeGridOpenCloseNode(string rowID)
        {
            GridChanged();
        }

        /// <summary>
        /// Forwards the click only when a handler is attached. Asserting UnmanagedCode stops code
        /// access security stack walks for that permission at this frame, so subscribers can be
        /// invoked even when callers higher up lack it.
        /// </summary>
        void treegrid_GridClick(string rowID, int column)
        {
            if (gridClick != null)
            {
                System.Security.Permissions.SecurityPermission sp = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
                sp.Assert();
                gridClick(rowID, column);
            }
        }

        /// <summary>
        /// Returns the subscriber's result, or null when no handler is attached.
        /// </summary>
        object treegrid_GridEditCell(int type, string rowID, int column)
        {
            if (gridEditCell != null)
            {
                System.Security.Permissions.SecurityPermission sp = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
                sp.Assert();
                return gridEditCell(type, rowID, column);
            }
            return null;
        }

        void treegrid_GridMenuClick(string menuItem, string menuRowID, int menuColumnPosition)
        {
            if (gridMenuClick != null)
            {
                System.Security.Permissions.SecurityPermission sp = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
                sp.Assert();
                gridMenuClick(menuItem, menuRowID, menuColumnPosition);
            }
        }

        /// <summary>
        /// Returns false when no handler is attached.
        /// </summary>
        bool treegrid_GridMenuInit(string menuRowID, int menuColumnPosition, IPointWrapperComIncoming p)
        {
            if (gridMenuInit != null)
            {
                System.Security.Permissions.SecurityPermission sp = new System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode);
                sp.Assert();
                return gridMenuInit(menuRowID, menuColumnPosition, p);
            }
            return false;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Loads from the XML property, if it is set, when the form first loads, then raises
            // OnStart. Host code should set XML before then, or call Load itself.
            if (!String.IsNullOrEmpty(XMLVar)) Load(XMLVar);
            // OnStart fires whether or not anything was loaded, so handlers may find an empty
            // control.
            if (onStart != null) onStart();
        }

        /// <summary>
        /// Recalculates the chart size before refreshing, so the new set of visible rows is drawn
        /// at the right extent; does nothing before a chart exists.
        /// </summary>
        internal virtual void GridChanged()
        {
            if (ganttchart != null)
            {
                ganttchart.OnChartSizeChanged();
                ganttchart.Refresh();
            }
        }

        /// <summary>
        /// Scrolls the tree grid; needs Load to have created it.
        /// </summary>
        internal void VScrollTo(int pos)
        {
            treegrid.VScrollTo(pos);
        }
        #endregion

        #region printing

        /// <summary>
        /// Returns a configured PrintDocument whose BeginPrint and PrintPage handlers paint this
        /// control, and the caller owns it from then on. The local is set to null before returning,
        /// so the finally block disposes the document only when setup threw partway through.
        /// </summary>
        public PrintDocument GetPrintDocument(Aras.Printing.PageSettings pageSettings)
        {
            PrintDocument printDocument = null;
            try
            {
                if (pageSettings == null) throw new ArgumentNullException("pageSettings");
                printDocument = new PrintDocument();
                printDocument.DefaultPageSettings = pageSettings;
                printDocument.PrinterSettings = pageSettings.PrinterSettings;
                printDocument.DocumentName = GetType().Name;
                printDocument.PrintPage += new PrintPageEventHandler(this.printDocument_PrintPage);
                printDocument.BeginPrint += new PrintEventHandler(this.printDocument_BeginPrint);

                PrintDocument ret = printDocument;
                printDocument = null;
                return ret;
            }
            finally
            {
                if (printDocument != null) printDocument.Dispose();
            }
        }

        /// <summary>
        /// Print state that BeginPrint resets and each PrintPage reads; BeginPrint runs first in
        /// each print job.
        /// </summary>
        int pagesToPrint;
        int currentPage;
        RectangleF printableArea;
        Rectangle contentArea;
        int pagesYCount;
        int pagesXCount;
        /// <summary>
        /// Printed grid width: the smaller of the tree grid's on-screen width and the full
        /// scrollable width of its inner grid.
        /// </summary>
        int gridWidth;

        /// <summary>
        /// Converts the content area to whole pixels, rounding the origin up and the size down so
        /// nothing passes the margins. It then tiles the combined grid-plus-chart size across
        /// pages; for example, 1500x900 on a 700x500 area gives 3 columns and 2 rows, 6 pages.
        /// </summary>
        private void printDocument_BeginPrint(object sender, PrintEventArgs e)
        {
            pagesToPrint = 0;
            currentPage = 0;
            pagesYCount = 0;
            pagesXCount = 0;

            PrintDocument printDocument = (PrintDocument)sender;
            Aras.Printing.PageSettings pageSettings = (Aras.Printing.PageSettings)printDocument.DefaultPageSettings;

            //With anything different from DisplayAreaI partially visible strings are not painted (individually for each GanttCanvas).
            printableArea = pageSettings.PrintableAreaI;

            RectangleF marginBounds = pageSettings.ContentAreaI;

            contentArea = new Rectangle();
            contentArea.X = (int)Math.Ceiling(marginBounds.X);
            contentArea.Y = (int)Math.Ceiling(marginBounds.Y);

            contentArea.Width = (int)Math.Floor(marginBounds.Width);
            contentArea.Height = (int)Math.Floor(marginBounds.Height);
            // A zero or negative content size would make the page-count divisions below
            // meaningless, so it is rejected here.
            if (contentArea.Height <= 0 || contentArea.Width <= 0) throw new Exception("Print margins are too wide");

            Size chartSize = ganttchart.ChartSize;
            // Controls[0] is expected to be the Grid inside the tree grid container; the cast
            // throws otherwise.
            gridWidth = Math.Min(treegrid.Width, ((Grid)treegrid.Controls[0]).AutoScrollMinSize.Width);
            // Only this local copy of the chart size is widened, so the page columns cover the
            // grid and the chart together.
            chartSize.Width += gridWidth;

            pagesYCount = (int)Math.Ceiling(chartSize.Height / (float)contentArea.Height);
            pagesXCount = (int)Math.Ceiling(chartSize.Width / (float)contentArea.Width);
            pagesToPrint = pagesYCount * pagesXCount;
        }

        //rectToDraw - rectangle in chart coords.
        private void drawTreeGrid(Rectangle rectToDraw, int chartHeaderHeight, int completeHeight, System.Drawing.Graphics graphics)
        {
            // Only pages whose left edge lies within the grid width draw any part of the tree
            // grid.
            if (rectToDraw.X <= gridWidth)
            {
                // Padding between the chart header and the grid header, the same difference
                // SetupHeaderHeight uses; for example, a chart header of 40 and a grid header of
                // 18 give 22.
                int treegridPartHeight = chartHeaderHeight - treegrid.HeaderHeight;                
                // On the first row of pages moveY equals the padding (22 when Y is 0); on later
                // rows it is negative and is clamped to 0.
                int moveY = treegridPartHeight - rectToDraw.Y;
                if (moveY < 0) moveY = 0;//drawing of treegridPartHeight has already been done.
                // Width is the rest of the grid from this page's x, capped at the page width; for
                // example, gridWidth 900 with the page at x 700 gives 200.
                Rectangle gridRect = new Rectangle(0, 0, gridWidth - rectToDraw.X, contentArea.Height - moveY);
                if (gridRect.Width > contentArea.Width) gridRect.Width = contentArea.Width;

                //Filling empty space above the tree grid.
                if (moveY > 0)
                {
                    using (SolidBrush sb = new SolidBrush(treegrid.BackColor))
                    {
                        graphics.FillRectangle(sb, 0, 0, gridRect.Width, moveY);
                    }
                }

                // Shifts down by the padding and clips to the grid slice; the next line maps the
                // page rectangle into grid coordinates by removing the padding from Y.
                graphics.TranslateTransform(0, moveY);
                graphics.SetClip(gridRect);
                gridRect = new Rectangle(rectToDraw.X, rectToDraw.Y - treegridPartHeight, gridRect.Width, gridRect.Height);
                if (gridRect.Y < 0) gridRect.Y = 0;

                using (PaintEventArgs pea = new PaintEventArgs(graphics, gridRect))
                {
                    // DoPaint paints from the grid's own origin, so this translation puts the
                    // requested slice at the page corner, and the following translations undo it
                    // and the padding shift. The clip is left set, and drawSeparator and drawChart
                    // each replace it.
                    graphics.TranslateTransform(-gridRect.X, -gridRect.Y);
                    Grid grid = (Grid)treegrid.Controls[0];
                    grid.DoPaint(pea, new Point(), grid.AutoScrollMinSize);
                    graphics.TranslateTransform(gridRect.X, gridRect.Y);
                }
                graphics.TranslateTransform(0, -moveY);
            }
        }

        private void drawSeparator(Rectangle rectToDraw, int chartHeaderHeight, int completeHeight, System.Drawing.Graphics graphics)
        {
            if (gridWidth <= rectToDraw.Right && gridWidth + splitterWidth >= rectToDraw.Left)
            {
                // The splitter's x relative to the page's left edge; for example, gridWidth 900 on
                // a page starting at 700 gives 200, and a page starting at 1400 fails the test
                // above.
                int intersectReal = gridWidth - rectToDraw.Left;
                int intersect = intersectReal;
                graphics.TranslateTransform(intersect, 0);
                Rectangle sepRect = new Rectangle(0, rectToDraw.Y, splitterWidth, contentArea.Height);

                // Cuts the strip at the bottom of the complete chart; for example, content height
                // 500, complete height 800 and page top 500 give extra 200 and a 300-pixel strip.
                int extra = sepRect.Height - (completeHeight - rectToDraw.Top);
                if (extra > 0) sepRect.Height -= extra;

                // Cuts the strip at the page's right edge; for example, an offset of 695 on a
                // 700-wide page leaves 5 of its 9 pixels.
                extra = intersectReal + splitterWidth - contentArea.Width;
                if (extra > 0) sepRect.Width -= extra;

                extra = intersectReal;
                // A negative offset means the splitter began on the previous page; for example, -5
                // gives Width 4 and X 5, so painting starts five pixels into the splitter.
                if (extra < 0)//if intersect < 0
                {
                    sepRect.Width += extra;
                    sepRect.X -= extra;//Width and offset are increased. X is increased by negative extra.
                }
                // The clip is set in the already shifted coordinates, so only the computed strip
                // is painted.
                graphics.SetClip(new Rectangle(0, 0, sepRect.Width, sepRect.Height));

                using (PaintEventArgs pea = new PaintEventArgs(graphics, sepRect))
                {
                    graphics.TranslateTransform(-sepRect.X, -sepRect.Y);
                    // The splitter's shared paint routine, called here with the printer Graphics.
                    splitter.DoPaint(pea);
                    graphics.TranslateTransform(sepRect.X, sepRect.Y);
                }
                graphics.TranslateTransform(-intersect, 0);
            }
        }

        /// <summary>
        /// Draws the part of the chart that lies to the right of the grid and splitter on this
        /// page: first the header band, then the chart body. Each gets its own translation so the
        /// chart's drawing code works in its own coordinates.
        /// </summary>
        private void drawChart(Rectangle rectToDraw, int chartHeaderHeight, int completeHeight, System.Drawing.Graphics graphics)
        {
            if (gridWidth + splitterWidth < rectToDraw.Right)
            {
                Rectangle intersectedRect = new Rectangle(new Point(0, 0), contentArea.Size);

                // Converts the page's right edge to chart coordinates by removing the grid and
                // splitter widths, and trims the clip past the chart's end; for example, page
                // right 2100, chart width 1000 and grid 900 give extra 191.
                int extra = rectToDraw.Right - ganttchart.ChartSize.Width - gridWidth - splitterWidth;//while printing chartSize.Width += gridWidth
                if (extra > 0) intersectedRect.Width -= extra;

                // On the page where the chart begins, the clip starts after the grid and splitter;
                // for example, page left 700 with grid 900 starts it at 209.
                extra = gridWidth + splitterWidth - rectToDraw.Left;
                if (extra > 0)
                {
                    intersectedRect.X += extra;
                    intersectedRect.Width -= extra;
                }

                // Trims the clip below the end of the chart body.
                extra = rectToDraw.Bottom - completeHeight;
                if (extra > 0) intersectedRect.Height -= extra;

                graphics.SetClip(intersectedRect);

                //Drawing header.
                if (chartHeaderHeight > rectToDraw.Top)
                {
                    // Offsets by the grid-plus-splitter width and the page top so the header band
                    // lines up with the page.
                    int moveX = gridWidth + splitterWidth - rectToDraw.Left;
                    int basicMoveY = -rectToDraw.Top;

                    graphics.TranslateTransform(moveX, basicMoveY);
                    Rectangle headerRect = new Rectangle(rectToDraw.Left - gridWidth - splitterWidth, rectToDraw.Top,
                        intersectedRect.Width, chartHeaderHeight - rectToDraw.Top);
                    if (headerRect.X < 0) headerRect.X = 0;

                    using (PaintEventArgs pea = new PaintEventArgs(graphics, headerRect))
                    {
                        ganttchart.DrawHeader(pea, new Point());//Default headerRect.X, headerRect.Y are used.
                    }
                    graphics.TranslateTransform(-moveX, -basicMoveY);
                }

                //Drawing chart.
                if (rectToDraw.Bottom > chartHeaderHeight)
                {
                    // On the first page column and row, these move the chart body right of the
                    // grid and below the header. On later pages they are clamped to 0, and
                    // chartRect carries the offset instead.
                    int moveX = gridWidth + splitterWidth - rectToDraw.Left;
                    int moveY = chartHeaderHeight - rectToDraw.Top;
                    if (moveX < 0) moveX = 0;
                    if (moveY < 0) moveY = 0;
                    graphics.TranslateTransform(moveX, moveY);

                    // The page rectangle in chart-body coordinates, with negative values clamped
                    // to 0; for example, page left 1400, top 500, grid 900 and header 40 give X
                    // 491 and Y 460.
                    Rectangle chartRect = new Rectangle(rectToDraw.Left - gridWidth - splitterWidth, rectToDraw.Top - chartHeaderHeight,
                        intersectedRect.Width, intersectedRect.Height - moveY);
                    if (chartRect.X < 0) chartRect.X = 0;
                    if (chartRect.Y < 0) chartRect.Y = 0;
                    using (PaintEventArgs pea = new PaintEventArgs(graphics, chartRect))
                    {
                        graphics.TranslateTransform(-chartRect.X, -chartRect.Y);
                        ganttchart.DrawChart(pea, new Point());//Default chartRect.X, chartRect.Y are used.
                        graphics.TranslateTransform(chartRect.X, chartRect.Y);
                    }
                    graphics.TranslateTransform(-moveX, -moveY);
                }
            }
        }



        /// <summary>
        /// Maps the 1-based page counter to a column and row, filling one row of pages at a time;
        /// with 3 columns, page 4 gives column 1, row 2, and page 3 gives column 3, row 1. Then it
        /// paints the tree grid, separator and chart, in that order.
        /// </summary>
        private void printDocument_PrintPage(object sender, PrintPageEventArgs e)
        {
            currentPage++;

            //Origin in chart coords.
            int xOriginPageNo = currentPage % pagesXCount;
            int yOriginPageNo = currentPage / pagesXCount + 1;
            if (xOriginPageNo == 0)
            {
                xOriginPageNo = pagesXCount;
                yOriginPageNo--;
            }

            System.Drawing.Graphics graphics = e.Graphics;
            // Moves the origin to the content area's corner, so all drawing below uses coordinates
            // relative to the content area.
            graphics.TranslateTransform(contentArea.X, contentArea.Y);

            //contentArea.Location indicates shift from page's top left corner to content area. This shift equals two magrins for tree view
            //or one magrin for the chart.
            int xOrigin = (xOriginPageNo - 1) * contentArea.Width;
            // Together with xOrigin, this is the page's top-left in combined grid-plus-chart
            // coordinates; for example, column 2, row 2 on a 700x500 area starts at (700, 500).
            int yOrigin = (yOriginPageNo - 1) * contentArea.Height;

            Rectangle rectToDraw = new Rectangle(new Point(xOrigin, yOrigin), contentArea.Size);//Content area on this page in chart coords.

            //Height of the upper left square part of the chart in treeview coords.
            int chartHeaderHeight = ganttchart.Controls[0].Height;
            // Header band plus chart body; the draw methods use it to trim the last row of pages.
            int completeHeight = chartHeaderHeight + ganttchart.ChartSize.Height;

            drawTreeGrid(rectToDraw, chartHeaderHeight, completeHeight, graphics);
            drawSeparator(rectToDraw, chartHeaderHeight, completeHeight, graphics);
            drawChart(rectToDraw, chartHeaderHeight, completeHeight, graphics);

            // Stops once the count from BeginPrint is reached; for example, 6 pages end after the
            // sixth.
            e.HasMorePages = currentPage < pagesToPrint;
        }
        #endregion

        /// <summary>
        /// Passes to the tree grid; errors are reported and rethrown, as in the other public entry
        /// points.
        /// </summary>
        public void ExpandAll()
        {
            try
            {
                treegrid.ExpandAll();
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        public void CollapseAll()
        {
            try
            {
                treegrid.CollapseAll();
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        #region display components
        /// <summary>
        /// Blank strip above the tree grid, sized by SetHeaderHeight so grid rows line up with
        /// chart rows; it paints a white top and left edge whenever the repainted area touches
        /// those edges.
        /// </summary>
        class ProjectHeader : Control
        {
            internal ProjectHeader()
            {
                SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer, true);
            }
            Pen pen = new Pen(Color.White);
            protected override void OnPaint(PaintEventArgs e)
            {
                base.OnPaint(e);
                //Painting with Line bacause Line does not break border and corner
                int left = e.ClipRectangle.Left;
                int right = e.ClipRectangle.Right;
                int top = e.ClipRectangle.Top;
                int bottom = e.ClipRectangle.Bottom;

                if (top == 0) e.Graphics.DrawLine(pen, left, 0, right, 0);
                if (left == 0) e.Graphics.DrawLine(pen, 0, top, 0, bottom);
                
            }
        }

        /// <summary>
        /// Holds the header strip on top and the tree grid below, and is docked left in the main
        /// control; OnLayout positions both children by hand.
        /// </summary>
        class TreeContainer : ContainerControl
        {
            ProjectHeader header;
            internal TreeContainer(TreeGridContainer treegrid)
            {
                this.TreeGrid = treegrid;
                // The container and the header take the grid's header color, so the padding strip
                // matches the grid header.
                this.BackColor = treegrid.HeaderBackColor;

                header = new ProjectHeader();
                header.BackColor = this.BackColor;

                this.SuspendLayout();

                this.Dock = DockStyle.Left;
                this.Controls.Add(this.TreeGrid);
                this.Controls.Add(header);

                this.SetStyle(ControlStyles.Opaque, true);
                this.ResumeLayout();
            }

            internal TreeGridContainer TreeGrid;

            internal void SetHeaderHeight(int height)
            {
                header.Height = height;
            }

            /// <summary>
            /// Keeps the header and grid at the full container width and places the grid right
            /// under the header, filling the remaining height. Each value is assigned only when it
            /// differs, since size changes raise further layout. A container shorter than the
            /// header leaves the grid's height unchanged.
            /// </summary>
            protected override void OnLayout(LayoutEventArgs levent)
            {
                base.OnLayout(levent);
                this.SuspendLayout();
                int Container_Width = this.Width;
                int Header_Height = header.Height;
                int GridHeight = this.Height - Header_Height;
                if (Container_Width != header.Width)
                {
                    header.Width = Container_Width;
                }
                if (Container_Width != this.TreeGrid.Width)
                {
                    this.TreeGrid.Width = Container_Width;
                }
                if (Header_Height != this.TreeGrid.Top)
                {
                    this.TreeGrid.Top = Header_Height;
                }
                if (GridHeight >= 0 && GridHeight != this.TreeGrid.Height)
                {
                    this.TreeGrid.Height = GridHeight;
                }
                this.ResumeLayout();
            }
        }

        /// <summary>
        /// Fixed-width splitter between tree and chart. DoPaint serves both screen painting and
        /// printing: it fills the clip area and draws three one-pixel vertical lines at x 3, 4 and
        /// 5.
        /// </summary>
        class ProjectSplitter : System.Windows.Forms.Splitter
        {
            internal ProjectSplitter()
            {
                // Lets the user drag the resized tree side down to one pixel.
                MinSize = 1;
                this.Width = splitterWidth;
                this.BackColor = SystemColors.Control;
            }

            protected override void OnPaint(PaintEventArgs e)
            {
                DoPaint(e);
            }

            internal void DoPaint(PaintEventArgs e)
            {
                base.OnPaint(e);
                Graphics graphics = e.Graphics;
                Rectangle clipRect = e.ClipRectangle;
                int left = clipRect.Left;
                int right = clipRect.Right;
                int top = clipRect.Top;
                int bottom = clipRect.Bottom;

                using (SolidBrush backgroundBrush = new SolidBrush(this.BackColor))
                {
                    graphics.FillRectangle(backgroundBrush, clipRect);
                }

                // Each line is drawn only when its x lies within the clip rectangle, so a partial
                // repaint or a partly printed strip draws just the lines it covers.
                if (left <= 3 && right >= 3)
                {
                    using (Pen highlight = new Pen(Color.FromArgb(201, 255, 255)))
                    {
                        graphics.DrawLine(highlight, 3, top, 3, bottom);
                    }
                }
                if (left <= 4 && right >= 4)
                {
                    using (Pen shadow = new Pen(Color.FromArgb(141, 182, 205)))
                    {
                        graphics.DrawLine(shadow, 4, top, 4, bottom);
                    }
                }
                if (left <= 5 && right >= 5)
                {
                    using (Pen downShadow = new Pen(Color.FromArgb(98, 127, 143)))
                    {
                        graphics.DrawLine(downShadow, 5, top, 5, bottom);
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Thrown by LoadPredecessors for an entry that fails the predecessor pattern; Load reports
        /// it and rethrows it.
        /// </summary>
        class InvalidPredecessorException : Exception
        {
            public InvalidPredecessorException(string messsage) : base(messsage)
            {
            }
        }
    }
}
