using System;
using System.Drawing;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
    /// <summary>
    /// This class represents the <b>Task Object</b> in  the Gantt Chart. The task object
    /// contains the task information, time fields and status. Gantt cahrt will maintain a
    /// vector of Task object to represent the time based task associated with it.
    /// This class also has the information related with the task and corresponding  time
    /// fields with respect to parent.
    /// Derived Classes:
    /// None
    /// Associated Interfaces:
    /// None
    /// </summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None), Guid("5CE5D619-A57E-46ea-B2F6-3269FFE754E4")]
    public class Task : IInvaldatingControl, ITaskComIncoming
    {
        private Project project;

        /// <summary>
        /// Short description of member variable task id
        /// </summary>
        private string id;
        /// <summary>
        /// Short description of member variable task name
        /// </summary>
        private string name;
        /// <summary>
        /// Short description of member variable task start date
        /// </summary>
        private DateTime startDate;
        /// <summary>
        /// Short description of member variable task end date
        /// </summary>
        private DateTime endDate;
        /// <summary>
        /// Short description of member variable task duration
        /// </summary>
        private int duration;
        /// <summary>
        /// Short description of member variable task working duration
        /// </summary>
        private int workingDuration;
        private ArrayList completedBefore;
        private ArrayList startedAfter;
        private int index;
        private int percent;
        private string deliverable;
        private string predecessor;
        private string assigned;
        private string num;
        private int is_milestone;
        private int quadMonth;
        private Task parent;
        private bool selected;
        private Dictionary<Task, Predecessor> predecessors = new Dictionary<Task, Predecessor>();
        /// <summary>
        /// Returns the id of the task
        /// </summary>
        /// <returns>
        /// returns string representation of the task id.
        /// </returns>
        public string GetId()
        {
            try
            {
                return this.id;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Returns the name of the task
        /// </summary>
        /// <returns>
        /// returns string representation of the task name.
        /// </returns>
        public string GetName()
        {
            try
            {
                return this.name;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Returns the display name of the task. Display name consist
        /// regular task name followed by the start date and end date of the task.
        /// </summary>
        /// <returns>
        /// Returns string representation of display name of the task.
        /// </returns>
        public string GetDisplayName()
        {
            try
            {
                string result;
                // The dates are shown only when the start date is set, and the formatting is left
                // to the project.
                if (this.startDate != GanttChart.DateTimeNull)
                {

                    result = this.name + " [" +
                    this.project.FormatDate(this.startDate) + " - " +
                    this.project.FormatDate(this.endDate) + "]";
                }
                else
                {
                    result = this.name;
                }
                return result;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Sets the start date of the Task. If the end date lies before the
        /// new start date, the end date is moved by the duration; otherwise
        /// the duration is recomputed.
        /// </summary>
        /// <param name="value">New start date of the task.</param>
        public void SetStartDate(DateTime value)
        {
            // Dates are cut to midnight so durations count whole days. An end date before the new
            // start is pushed forward by the current duration, keeping the length. Otherwise the
            // duration is recomputed from the two dates. Observers are notified in both cases.
            this.startDate = value.Date;
            if (this.endDate < this.startDate) this.endDate = NextDate(ref this.startDate, this.duration);
            else this.duration = Length(this.startDate, this.endDate);
            FireChanged(this);
        }
        /// <summary>
        /// This function returns the start date associated with the start time.
        /// </summary>
        /// <returns>
        /// Start date of the task.
        /// </returns>
        public DateTime GetStartDate()
        {
            return this.startDate;
        }
        /// <summary>
        /// Sets the end date of the Task. If the new end date lies before the
        /// start date, the start date is moved back by the duration; otherwise
        /// the duration is recomputed.
        /// </summary>
        /// <param name="value">New end date of the task.</param>
        public void SetEndDate(DateTime value)
        {
            this.endDate = value.Date;
            // This mirrors SetStartDate. A start date after the new end is pulled back by the
            // current duration, using timeline units through PrevDate.
            if (this.endDate < this.startDate) this.startDate = PrevDate(ref this.endDate, this.duration);
            else this.duration = Length(this.startDate, this.endDate);
            FireChanged(this);
        }
        /// <summary>
        /// This function returns the end date associated with the task.
        /// </summary>
        /// <returns>
        /// `End date of the task.
        /// </returns>
        public DateTime GetEndDate()
        {
            return this.endDate;
        }
        /// <summary>
        /// This function will consume the system time interval, passed as parameter
        /// and set the value to the task duration.
        /// </summary>
        /// <param name="value">
        /// Time duration.
        /// </param>
        public void SetDuration(int value)
        {
            try
            {
                // The working duration is overwritten together with the duration. The end date is
                // moved by calendar days, whatever the timeline delta is.
                this.duration = this.workingDuration = value;
                this.endDate = this.startDate.AddDays(value);
                FireChanged(this);
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Get the period of time in which the task will be completed.
        /// This function will return the time for which the task will be completed.
        /// The task time will be counted with respect to the time-line, computation
        /// will be done according to the time-line selection.
        /// E.g. if we have decided to view the task according to the Day of the month
        /// then the duration of the task will be counted in the number of Days.
        /// This function is just opposite to the GetStartDate(), this function
        /// derives the end date by checking the computed interval.
        /// </summary>
        /// <returns>
        /// Returns the time duration of the task. In our example computed duration
        /// will be the number of days required to complete this task.
        /// </returns>
        public int GetDuration()
        {
            try
            {
                return this.duration;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This function will consume the system time interval, passed as parameter
        /// and set the value to the task duration.
        /// </summary>
        /// <param name="value">
        /// Time duration.
        /// </param>
        public void SetWorkingDuration(int value)
        {
            try
            {
                this.workingDuration = value;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Get the period of working time in which the task will be completed.
        /// This function will return the time for which the task will be completed.
        /// The task time will be counted with respect to the time-line, computation
        /// will be done according to the time-line selection.
        /// E.g. if we have decided to view the task according to the Day of the month
        /// then the duration of the task will be counted in the number of Days.
        /// This function is just opposite to the GetStartDate(),
        /// this function derives the end date by checking the computed interval.
        /// </summary>
        /// <returns>
        /// Returns the time duration of the task. In our example computed duration
        /// will be the number of days required to complete this task.
        /// </returns>
        public int GetWorkingDuration()
        {
            try
            {
                return this.workingDuration;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This function returns the time interval used by the system to
        /// compute the start and end date of the task. The returned value
        /// is used internally by the system to compute the other derived
        /// values of start and end date.
        /// </summary>
        /// <returns>
        /// Returns the time interval used by the system.
        /// </returns>
        public Times_Fields GetDelta()
        {
            try
            {
                return this.delta;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        private Times_Fields delta
        {
            get
            {
                // With no project the timeline falls back to days.
                return this.project != null ? this.project.GetDelta() : Times_Fields.DAY;
            }
        }
        /// <summary>
        /// This method is required to get the array list containing all the
        /// Dependency objects associated with the  task as started.
        /// </summary>
        /// <returns>
        /// Returns the array list containing all dependency as started.
        /// </returns>
        public ArrayList GetDependencies()
        {
            return this.startedAfter;
        }
        /// <summary>
        /// This method is required to get the array list containing all the
        /// Task objects, which are completing before commencement of this task.
        /// </summary>
        /// <returns>
        /// Array list containing the tasks which will be ended before
        /// commencement of this task.
        /// </returns>
        public ArrayList GetParentTasks()
        {
            return this.completedBefore;
        }
        /// <summary>
        /// This function will set the label color for this task.
        /// </summary>
        /// <param name="value">
        /// Color setting for this task.
        /// </param>
        public void SetLabelColor(Color value)
        {
            this.labelColor = value;
        }
        /// <summary>
        /// This function will return the label color of this task.
        /// </summary>
        /// <returns>
        /// Return the color setting of this task.
        /// </returns>
        public Color GetLabelColor()
        {
            return this.labelColor;
        }
        /// <summary>
        /// This function will set the bar color for this task.
        /// </summary>
        /// <param name="value">
        /// Color setting for this task.
        /// </param>
        public void SetBarColor(Color value)
        {
            this.barColor = value;
        }
        /// <summary>
        /// This function will return the bar color of this task.
        /// </summary>
        /// <returns>
        /// Return the color setting of this task bar.
        /// </returns>
        public Color GetBarColor()
        {
            return this.barColor;
        }
        /// <summary>
        /// This function will set the label font for this task.
        /// </summary>
        /// <param name="value">
        /// Font setting for this task.
        /// </param>
        public void SetLabelFont(Font value)
        {
            this.labelFont = value;
        }
        /// <summary>
        /// This function will return the label font of this task.
        /// </summary>
        /// <returns>
        /// Return the font setting of this task.
        /// </returns>
        public Font GetLabelFont()
        {
            return this.labelFont;
        }
        /// <summary>
        /// If the user want to assign the some property to the Task object the user
        /// can assign any type for that particular task.
        /// <example>
        /// Following is te example to add user data with task and get it back.
        /// <code>
        /// IWbsComIncoming gc;
        /// ITaskComIncoming parent;
        /// ITaskComIncoming child;
        /// IDependencyComIncoming dependency;
        /// parent = gc.AddParentTask( "Analysis" );
        /// USER_DATA userData = new USER_DATA();
        /// userData.projectPlan = 2000000.0;
        /// parent.SetUserData(userData);
        /// child = parent.AddChildTask("Product Specification");
        /// dependency = child.AddDependency(parent);
        /// dependency.SetPrecedence(PrecedenceType.SS);
        /// USER_DATA data = (USER_DATA) parent.GetUserData();
        /// String s = data.projectPlan.ToString();
        /// Console.WriteLine(s);
        /// </code>
        /// USER_DATA is the User defined type.
        /// </example>
        /// </summary>
        /// <param name="value">
        /// Type of user data any object can be assigned as user property.
        /// </param>
        public void SetUserData(object value)
        {
            try
            {
                this.userData = value;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Returns the user property for the task.
        /// <example>
        /// Following is te example to add user data with task and get it back.
        /// <code>
        /// IWbsComIncoming gc;
        /// ITaskComIncoming parent;
        /// ITaskComIncoming child;
        /// IDependencyComIncoming dependency;
        /// parent = gc.AddParentTask( "Analysis" );
        /// USER_DATA userData = new USER_DATA();
        /// userData.projectPlan = 2000000.0;
        /// parent.SetUserData(userData);
        /// child = parent.AddChildTask("Product Specification");
        /// dependency = child.AddDependency(parent);
        /// dependency.SetPrecedence(PrecedenceType.SS);
        /// USER_DATA data = (USER_DATA) parent.GetUserData();
        /// String s = data.projectPlan.ToString();
        /// Console.WriteLine(s);
        /// </code>
        /// USER_DATA is the User defined type.
        /// </example>
        /// </summary>
        /// <returns>
        /// Returns the user property object.
        /// </returns>
        public object GetUserData()
        {
            try
            {
                return this.userData;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        internal void SetIndex(int value)
        {
            this.index = value;
        }
        internal int GetIndex()
        {
            return this.index;
        }
        /// <summary>
        /// This function returns the parent Task for the Task.
        /// Function helps to get parent task for the any task instance.
        /// </summary>
        /// <returns>
        /// Returns the parent task of this task.
        /// </returns>
        public Task GetParentTask()
        {
            try
            {
                return this.parent;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        ITaskComIncoming ITaskComIncoming.GetParentTask()
        {
            try
            {
                return this.parent;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Get the Child task count performed under this WBS object.
        /// </summary>
        /// <returns>
        /// Returns the number of child task or the sub task performed under this task.
        /// </returns>
        public int GetChildTaskCount()
        {
            try
            {
                return this.childs.Count;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This function performs setting required for task selection.
        /// This function is used to make the task selected or not selected.
        /// This is simple flag. Application using the later can process it
        /// accordingly.
        /// </summary>
        /// <param name="value">
        /// Selection Flag to select or unselect the task from chart.
        /// </param>
        public void SetSelected(bool value)
        {
            // Observers are told before the flag changes, so while they handle the event
            // GetSelected still returns the old state.
            try
            {
                FireSelected(this, value);
                this.selected = value;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This function will return the selection state for the task.
        /// </summary>
        /// <returns>
        /// Returns whether the task is selected or not.
        /// </returns>
        public bool GetSelected()
        {
            try
            {
                return this.selected;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This function is setter for the selection state containing
        /// selection flag for the task.
        /// </summary>
        /// <value>
        /// Set the selection state.
        /// </value>
        internal virtual bool SelState
        {
            // This sets the flag without notifying observers, unlike SetSelected.
            set
            {
                this.selected = value;
            }
        }
        /// <summary>
        /// This function returns the status of the task to decide whether it will be
        /// shwon as a milestone or not.
        /// </summary>
        /// <returns>
        /// status of milestone.
        /// </returns>
        public int GetIsMilestone()
        {
            try
            {
                return this.is_milestone;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        public string GetPredecessor()
        {
            try
            {
                return this.predecessor;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        public void SetPredecessor(string val)
        {
            try
            {
                this.predecessor = val;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        public string GetAssigned()
        {
            try
            {
                return this.assigned;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        public void SetAssigned(string val)
        {
            try
            {
                this.assigned = val;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        public string GetNum()
        {
            try
            {
                return this.num;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        public void SetNum(string val)
        {
            try
            {
                this.num = val;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This sets the status of the task to decide whether it should be shwon
        /// as a milestone or not.
        /// </summary>
        /// <param name="val">
        /// Status whether it is a milestone or not.
        /// </param>
        public void SetIsMilestone(int val)
        {
            try
            {
                this.is_milestone = val;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Gets the selected Dependency when the user selects the dependency Jet tool on the chart.
        /// </summary>
        /// <returns>
        /// User selected dependency.
        /// </returns>
        public IDependencyComIncoming GetSelectedDependency()
        {
            try
            {
                // This returns the first dependency, and it throws when the task has none.
                return this.GetDependency(0);
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        internal void SetObserver(Wbs value)
        {
            this.observer.Add(value);
        }
        /// <summary>
        /// This function is to get the array list of the observer associated
        /// with this task. Observer are the WBS object associated with the
        /// this task.
        /// </summary>
        /// <returns>
        /// Returns the observer list.
        /// </returns>
        public ArrayList GetObserverList()
        {
            return this.observer;
        }
        /// <summary>
        /// This function sets the progress (complete) information of the task. This will
        /// help to draw the task progress bar according to the value passed as percent.
        /// </summary>
        /// <param name="value">
        /// Integer responsible for the complete percentage of task.
        /// </param>
        public void SetPercent(int value)
        {
            try
            {
                // Values are clamped to the range 0 to 100, so a value of 150 is stored as 100.
                if (value < 0)
                    value = 0;
                if (value > 100)
                    value = 100;
                this.percent = value;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This function returns the progress integer of the task progress bar.
        /// </summary>
        /// <returns>
        /// return the progress (complete) status of the task.
        /// </returns>
        public int GetPercent()
        {
            try
            {
                return this.percent;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This method is to set the progress bar color.
        /// </summary>
        /// <param name="value">
        /// Progress Bar Color.
        /// </param>
        public void SetProgressColor(Color value)
        {
            this.progColor = value;
        }
        /// <summary>
        /// This function returns the progress bar color of the bar.
        /// </summary>
        /// <returns>
        /// Progress Bar color.
        /// </returns>
        public Color GetProgressColor()
        {
            return this.progColor;
        }
        /// <summary>
        /// This function sets the deliverable value associated with
        /// the task. Deliverable value indicates the amount of work
        /// required to complete the particular task.
        /// </summary>
        /// <param name="value">
        /// Amount of work required to complete the task.
        /// </param>
        public void SetDeliverable(string value)
        {
            try
            {
                this.deliverable = value;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Returns the deliverable of the task or the amount of work required
        /// to complete the task.
        /// </summary>
        /// <returns>
        /// Amount of work required to complete the task.
        /// </returns>
        public string GetDeliverable()
        {
            try
            {
                return this.deliverable;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        internal Dictionary<Task, Predecessor> GetPredecessors()
        {
            return this.predecessors;
        }
        /// <summary>
        /// Short description of private method Length
        /// </summary>
        /// <param name="sd">
        /// Task start date
        /// </param>
        /// <param name="ed">
        /// Task end date
        /// </param>
        /// <returns>
        /// Task duration
        /// </returns>
        private int Length(DateTime sd, DateTime ed)
        {
            // The difference is in whole days divided by warpFactor. Since warpFactor stays 1
            // here, this is the plain day count, so a start on the 1st and an end on the 4th give
            // 3.
            return (ed - sd).Days / this.warpFactor;
        }
        private int quadDay = 1;
        private int warpFactor = 1;
        /// <summary>
        /// Compute the end date from the start date considering value as a duration.
        /// </summary>
        /// <param name="d">
        /// Reference to current date.
        /// </param>
        /// <param name="days">
        /// The Time duration.
        /// </param>
        /// <returns>
        /// next time interval.
        /// </returns>
        private DateTime NextDate(ref DateTime d, int days)
        {
            // The duration is scaled by the timeline unit. A week delta multiplies the days by 7,
            // a quarter delta multiplies the months by 3 and a year delta by 12. quadDay and
            // quadMonth, which InitInstance also set from the delta, then select whether the day
            // count or the month count applies.
            int daysVal = days;
            int monthVal = days;
            if (this.delta == Times_Fields.WEEK)
            {
                daysVal *= 7;
            }
            else if (this.delta == Times_Fields.QUARTER)
            {
                monthVal *= 3;
            }
            else if (this.delta == Times_Fields.YEAR)
            {
                monthVal *= 12;
            }
            DateTime newDate = d.AddMonths(this.quadMonth != 0 ? monthVal : 0);
            newDate = newDate.AddDays(this.quadDay != 0 ? daysVal : 0);
            return newDate;
        }
        /// <summary>
        /// Compute the start date given the end date and duration.
        /// </summary>
        /// <param name="d">
        /// Reference to current date.
        /// </param>
        /// <param name="days">
        /// Duration with respect to which start date will compute.
        /// </param>
        /// <returns>
        /// Computed date value.
        /// </returns>
        private DateTime PrevDate(ref DateTime d, int days)
        {
            // A negative duration moves the date backwards, using the same unit rules as NextDate.
            return this.NextDate(ref d, -1 * days);
        }
        /// <summary>
        /// Initialize the Task instance
        /// </summary>
        /// <param name="id">
        /// Task Id
        /// </param>
        /// <param name="name">
        /// Task name
        /// </param>
        /// <param name="project">
        /// Project
        /// </param>
        /// <param name="parent">
        /// Parent task
        /// </param>
        private void InitInstance(string id, string name, Project project, Task parent)
        {
            // A task with no dates starts now and runs for one timeline unit. NextDate reads
            // quadDay and quadMonth here, before InitInstance has set them from the delta, so it
            // uses the field defaults.
            DateTime st = DateTime.Now;
            DateTime et = this.NextDate(ref st, 1);
            this.InitInstance(id, name, st, et, project, parent);
        }
        private void InitInstance(string id, string name, DateTime sd, DateTime ed, Project project, Task parent)
        {
            this.id = id;
            this.name = name;
            sd = sd.Date;
            ed = ed.Date;
            this.project = project;
            this.parent = parent;
            this.startDate = sd;
            this.endDate = ed;
            // The working duration starts equal to the duration measured between the two dates.
            this.workingDuration = this.duration = this.Length(sd, ed);
            // These step sizes follow the project's delta at construction. When there is no
            // project, the default day stepping applies.
            switch (this.delta)
            {
                case Times_Fields.WEEK:
                    this.quadDay = 7;
                    this.quadMonth = 0;
                    break;
                case Times_Fields.MONTH:
                    this.quadDay = 0;
                    this.quadMonth = 1;
                    break;
                case Times_Fields.QUARTER:
                    this.quadDay = 0;
                    this.quadMonth = 3;
                    break;
                case Times_Fields.YEAR:
                    this.quadDay = 0;
                    this.quadMonth = 12;
                    break;
                default:
                    this.quadDay = 1;
                    this.quadMonth = 0;
                    break;
            }
            // These two lists exist only after InitInstance. Every constructor calls it, so
            // AddDependency and GetDependency can rely on them.
            this.startedAfter = ArrayList.Synchronized(new ArrayList(10));
            this.completedBefore = ArrayList.Synchronized(new ArrayList(10));
        }
        /// <summary>
        /// Short description of member variable bar color
        /// </summary>
        private Color barColor = Color.Empty;
        /// <summary>
        /// Short description of member variable label color
        /// </summary>
        private Color labelColor = Color.Empty;
        /// <summary>
        /// Short description of member variable progress color
        /// </summary>
        private Color progColor = Color.Empty;
        /// <summary>
        /// Short description of member variable observer
        /// </summary>
        private ArrayList observer = ArrayList.Synchronized(new System.Collections.ArrayList(10));
        /// <summary>
        /// Short description of member variable child Task
        /// </summary>
        private ArrayList childs = ArrayList.Synchronized(new System.Collections.ArrayList(10));
        /// <summary>
        /// Short description of member variable label font
        /// </summary>
        private System.Drawing.Font labelFont;
        /// <summary>
        /// Short description of member variable user data
        /// </summary>
        private object userData;

        private List<OnDrawEventArgs> pendingDrawList = new List<OnDrawEventArgs>();

        /// <summary>
        /// This function initializes a task object and assigns task name to it
        /// For each task appended to the chart, an integer identifier is generated.
        /// So we should have two constructors, one with arguments and one without
        /// a default constructor.
        /// </summary>
        /// <param name="name">
        /// Task Name
        /// </param>
        internal Task(string name)
        {
            this.InitInstance("", name, null, null);
        }

        /// <summary>
        /// This function initializes a task object and assigns task name to it
        /// For each task appended to the chart, an integer identifier is generated.
        /// So we should have two constructors, one with arguments and one without
        /// a default constructor.
        /// </summary>
        /// <param name="name">
        /// Task Name.
        /// </param>
        /// <param name="project">
        /// Project associated with this task.
        /// </param>
        /// <param name="parent">
        /// Parent task.
        /// </param>
        internal Task(string name, Project project, Task parent)
        {
            this.InitInstance("", name, project, parent);
        }

        /// <summary>
        /// This function initializes a task object and assigns task name to it
        /// For each task appended to the chart, an integer identifier is generated.
        /// So we should have two constructors, one with arguments and one without
        /// a default constructor.
        /// </summary>
        /// <param name="id">
        /// Task id.
        /// </param>
        /// <param name="name">
        /// Task name.
        /// </param>
        /// <param name="sd">
        /// Task start time.
        /// </param>
        /// <param name="ed">
        /// Task end time.
        /// </param>
        /// <param name="project">
        /// Project associated with this task.
        /// </param>
        /// <param name="parent">
        /// Parent task.
        /// </param>
        internal Task(string id, string name, DateTime sd, DateTime ed, Project project, Task parent)
        {
            this.InitInstance(id, name, sd, ed, project, parent);
        }

        internal bool RedrawRequires { get; set; }

        /// <summary>
        /// This function will be used to add the dependency between Tasks.
        /// Dependency can we be added directly to the Tasks which are previously
        /// appended to the chart. This function updates the pointer of the dependency
        /// list and complete before list accordingly.
        /// </summary>
        /// <param name="t">
        /// End task
        /// </param>
        /// <returns>
        /// Return the dependency created.
        /// </returns>
        public virtual Dependency AddDependency(Task t)
        {
            // This task records the dependency, and the other task records this task in its
            // completed-before list, so both ends can be found. Observers hear of the new
            // dependency only after both lists are updated.
            try
            {
                if (t == null)
                    throw new ArgumentNullException("t");
                Dependency dep = new Dependency(this, t);
                startedAfter.Add(dep);
                t.completedBefore.Add(this);
                FireCreated(dep);
                return dep;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        IDependencyComIncoming ITaskComIncoming.AddDependency(ITaskComIncoming t)
        {
            try
            {
                return this.AddDependency((Task)t);
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This function returns flag whether the queried Date will lie in the time interval
        /// of this particular task or not. If queried Date will lie in the time interval
        /// of the task object the method returns TRUE or else it will return FALSE
        /// This function is virtual function which will be helpful to decide whether the
        /// task is in progress for  a particular date or not.
        /// This function queries the date whether the task is in progress for this particular
        /// date. If this date is mapped to this particular Gantt chart object then the
        /// Function will return true else it will return false.
        /// </summary>
        /// <param name="d">
        /// Date which helps to decide whether the task is in progress or not.
        /// </param>
        /// <returns>
        /// True or False value indicating whether the based on Date this task object is
        /// in progess or not.
        /// </returns>
        public virtual bool IsInside(ref DateTime d)
        {
            // A task with a null start date is never inside. Otherwise the end points count as
            // inside within one timeline unit, according to eq, as do dates strictly between start
            // and end.
            return (this.startDate != GanttChart.DateTimeNull) && (this.eq(ref d, ref this.startDate) || this.eq(ref d, ref this.endDate) || (d > this.startDate && d < this.endDate));
        }
        /// <summary>
        /// This function returns flag whether the queried Date will coincide with
        /// the start time of this particular task or not. If queried date will
        /// coincide with the start task time of the task object the method
        /// returns TRUE or else it will return FALSE.
        /// </summary>
        /// <param name="d">
        /// Start date of the task
        /// </param>
        /// <returns>
        /// True or False flag indicating start
        /// of the task process or not.
        /// </returns>
        public virtual bool IsStart(ref DateTime d)
        {
            return this.startDate != GanttChart.DateTimeNull && this.eq(ref d, ref this.startDate);
        }
        /// <summary>
        /// This function returns flag whether the queried Date will coincide with the end time
        /// of this particular task or not.If queried date  will coincide  with the start task
        /// time of the task object the method returns TRUE or else it will return FALSE.
        /// </summary>
        /// <param name="d">
        /// End Date of the task
        /// </param>
        /// <returns>
        /// True or False flag indicating end of the task process or not.
        /// </returns>
        public virtual bool IsEnd(ref DateTime d)
        {
            return this.startDate != GanttChart.DateTimeNull && this.eq(ref d, ref this.endDate);
        }

        /// <summary>
        /// Two dates are equal if they fall within one timeline unit of each other. Day needs under
        /// 1 day, week under 7, month under 30, quarter under 91 and year under 365. Any other
        /// delta falls back to exact equality. Example: with a week delta, dates 6 days apart are
        /// equal and dates 7 days apart are not.
        /// </summary>
        private bool eq(ref DateTime d1, ref DateTime d2)
        {
            // The later and earlier dates are put in order first, so the span is never negative
            // and the result does not depend on argument order.
            DateTime later = (d1 > d2 ? d1 : d2);
            DateTime earlier = (d1 < d2 ? d1 : d2);
            TimeSpan ts = later - earlier;
            switch (this.delta)
            {
                case Times_Fields.DAY: return ts.Days < 1;
                case Times_Fields.WEEK: return ts.Days < 7;
                case Times_Fields.MONTH: return ts.Days < 30;
                case Times_Fields.QUARTER: return ts.Days < 91;
                case Times_Fields.YEAR: return ts.Days < 365;
            }
            return (d1 == d2);
        }
        /// <summary>
        /// Returns a child task by its id. Currently no task is returned.
        /// </summary>
        /// <param name="id">
        /// Adress of the Task  which is child of this task.
        /// </param>
        /// <returns>
        /// Task
        /// </returns>
        public ITaskComIncoming GetTask(int id)
        {
            try
            {
                // No lookup is done, so this returns null for every id.
                return null;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This function returns a new task initialized by the parameters (name,duration)
        /// provided to it. This task will be appended to the task list maintained by the
        /// gantt chart object.
        /// </summary>
        /// <param name="label">
        /// Task Name.
        /// </param>
        /// <returns>
        /// Task Created
        /// </returns>
        public Task AddNextTask(string label)
        {
            try
            {
                // The new task is a sibling, sharing this task's project and parent. It is not
                // added to the parent's child list.
                Task task = new Task(label, this.project, this.parent);
                FireCreated(task);
                return task;
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        ITaskComIncoming ITaskComIncoming.AddNextTask(string label)
        {
            try
            {
                return this.AddNextTask(label);
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// Add the child task to the existing task. Computes the hierarchical
        /// information for the report.
        /// </summary>
        /// <param name="label">
        /// Task Name.
        /// </param>
        /// <returns>
        /// Task
        /// </returns>
        public Task AddChildTask(string label)
        {
            // Observers hear of the child before it is attached. At that moment the child already
            // has its parent and project, but it is not yet in this task's child list.
            Task task = new Task(label, this.project, this);
            FireCreated(task);
            this.AddChildTask(task);
            return task;
        }
        /// <summary>
        /// Add the child task to the existing task. Computes the hierarchical
        /// information for the report.
        /// </summary>
        /// <param name="t">
        /// Task
        /// </param>
        public void AddChildTask(Task t)
        {
            // The child takes this task as parent and also takes this task's project. A child
            // already held by another task is not removed from that task's list.
            if (t == null)
                throw new ArgumentNullException("t");
            this.childs.Add(t);
            t.parent = this;
            t.project = this.project;
        }
        /// <summary>
        /// This function extracts the child task of the task and returns it to the
        /// client. This function takes array index as its parameter. The client
        /// can call GetChildTaskCount() to get the total number of child tasks
        /// performed under this particular Task. The returned Task object is
        /// initialized based on the  array value passed to this function.
        /// </summary>
        /// <param name="i">
        /// Integer value indicating the index of the child task.
        /// </param>
        /// <returns>
        /// Returns the ITaskComIncoming task object which is the child of this particular Task
        /// object.
        /// </returns>
        public Task GetChildTask(int i)
        {
            try
            {
                return (Task)this.childs[i];
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        ITaskComIncoming ITaskComIncoming.GetChildTask(int i)
        {
            try
            {
                return this.GetChildTask(i);
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// This function helps to update the properties (i.e. color, font) of this
        /// task and notifies the observers about the change.
        /// </summary>
        /// <param name="bgColor">
        /// Task background color to set.
        /// </param>
        /// <param name="selBgColor">
        /// Task background color when Task is selected.
        /// </param>
        /// <param name="textColor">
        /// Task label color.
        /// </param>
        /// <param name="selTextColor">
        /// Task label color when Task is selected.
        /// </param>
        /// <param name="font">
        /// Label font.
        /// </param>
        public virtual void UpdateProperties(string bgColor, string selBgColor, string textColor, string selTextColor, string font)
        {
            try
            {
                // Colours and fonts that are null or parse as empty leave the task's own settings
                // unchanged. Observers are still notified with every value, empty ones included,
                // and the selected colours are only passed on, never stored.
                Color backgroundColor = bgColor != null ? ParseColor(bgColor) : Color.Empty;
                Color textBackgroundColor = textColor != null ? ParseColor(textColor) : Color.Empty;
                Font newFont = font != null ? ParseFont(font) : null;
                if (!backgroundColor.IsEmpty)
                {
                    this.SetBarColor(backgroundColor);
                }
                if (!textBackgroundColor.IsEmpty)
                {
                    this.SetLabelColor(textBackgroundColor);
                }
                if (newFont != null)
                {
                    this.SetLabelFont(newFont);
                }
                FireProperties(
                    this,
                    backgroundColor,
                    selBgColor != null ? ParseColor(selBgColor) : Color.Empty,
                    textBackgroundColor,
                    selTextColor != null ? ParseColor(selTextColor) : Color.Empty,
                    newFont);
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        /// <summary>
        /// These functions are suitable for extracting dependencies between the tasks and
        /// its sub-task or parent task. Sine this system does not maintain the hierarchy.
        /// </summary>
        /// <param name="id">
        /// Index of the required dependency.
        /// </param>
        /// <returns>
        /// IDependencyComIncoming
        /// </returns>
        public virtual Dependency GetDependency(int id)
        {
            try
            {
                return (Dependency)this.startedAfter[id];
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        IDependencyComIncoming ITaskComIncoming.GetDependency(int id)
        {
            try
            {
                return this.GetDependency(id);
            }
            catch (Exception ex)
            {
                Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        private void FireCreated(object what)
        {
            for (int i = 0; i < this.observer.Count; i++)
            {
                Wbs s = (Wbs)this.observer[i];
                s.ObjectCreated(what);
            }
        }
        private void FireChanged(object what)
        {
            for (int i = 0; i < this.observer.Count; i++)
            {
                Wbs s = (Wbs)this.observer[i];
                s.ObjectChanged(what);
            }
        }
        private void FireSelected(object what, bool b)
        {
            for (int i = 0; i < this.observer.Count; i++)
            {
                Wbs s = (Wbs)this.observer[i];
                s.ObjectSelected(what, b);
            }
        }
        /// <summary>
        /// This function helps to read the color in the format defined in the
        /// specification  and sets it to the color type .This convert the Hexadecimal value .
        /// </summary>
        /// <param name="color">
        /// Encoded Hex string.
        /// </param>
        /// <returns>
        /// Color object.
        /// </returns>
        public static Color ParseColor(string color)
        {
            // Input must be "#" followed by hex digits. Null, blank or text without the "#" gives
            // black. The last six digits are read as RRGGBB, working back from the end. A missing
            // leading pair reads as 0, so "#FF" gives a blue of 255 and "#1234" gives green 0x12
            // and blue 0x34.
            if (color == null)
                return Color.Black;
            color = color.Trim();
            if (color.Length == 0)
                return Color.Black;
            if (!color.StartsWith("#"))
                return Color.Black;
            color = color.Substring(1);
            int r = 0, g = 0, b = 0;
            int len = color.Length;
            // A single digit after "#" is used directly as the blue value, without being shifted
            // into the high nibble.
            if (len < 2)
                return Color.FromArgb(0, 0, FromHex(color[0]));
            b = FromHex(color, len - 2, 2);
            g = FromHex(color, len - 4, 2);
            r = FromHex(color, len - 6, 2);
            return Color.FromArgb(r, g, b);
        }
        private static int FromHex(char c)
        {
            // Digits and upper-case letters are mapped. Lower-case letters give values above 15,
            // and the callers mask every value to its low four bits.
            return (c < 'A' ? c - '0' : c + 10 - 'A');
        }
        private static int FromHex(string s, int pos, int len)
        {
            int slen = s.Length;
            // A pair that would start before the string or run past its end reads as 0. This is
            // how short colour strings leave red or green at zero.
            if (pos < 0 || (pos + len) > slen)
                return 0;
            int r = 0;
            r |= ((FromHex(s[pos]) & 0x0f) << 4);
            r |= (FromHex(s[pos + 1]) & 0x0f);
            return r;
        }
        private void FireProperties(object what, Color bgColor, Color selBgColor, Color textColor, Color selTextColor, Font font)
        {
            for (int i = 0; i < this.observer.Count; i++)
            {
                Wbs s = (Wbs)this.observer[i];
                s.ObjectChanged(what, ref bgColor, ref selBgColor, ref textColor, ref selTextColor, font);
            }
        }
        /// <summary>
        /// Tokens are split on commas or semicolons and can come in any order. "bold" and "italic",
        /// in any case, add to the style. The last token that parses as an integer becomes the
        /// size. The first other token becomes the family name. Missing parts default to Helvetica
        /// at 11 points, and a size of zero or below also falls back to 11.
        /// </summary>
        private static Font ParseFont(string s)
        {
            string family = null;
            int size = -1;
            FontStyle style = FontStyle.Regular;
            string[] tokens = s != null ? s.Split(',', ';') : new string[0];
            for (int i = 0; i < tokens.Length; i++)
            {
                s = tokens[i].Trim();
                if (s.Length == 0)
                    continue;
                if (s.ToLower(System.Globalization.CultureInfo.InvariantCulture) == "bold")
                {
                    style |= FontStyle.Bold;
                }
                else if (s.ToLower(System.Globalization.CultureInfo.InvariantCulture) == "italic")
                {
                    style |= FontStyle.Italic;
                }
                else
                {
                    try
                    {
                        size = int.Parse(s);
                    }
                    catch (Exception)
                    {
                        if (family == null)
                            family = s;
                    }
                }
            }
            if (family == null)
                family = "Helvetica";
            if (size <= 0)
                size = 11;
            return new Font(family, (float)size, style);
        }

        /// <summary>
        /// A bar counts as filled at date d when d lies before the given percent of the span from
        /// start to end. At 100 percent every date counts, even on a zero-length span. At 0
        /// percent, or when start equals end, no date counts, which also keeps the division below
        /// from dividing by zero. Example: a span of 10 days with percent 40 gives true for day 3,
        /// where 100*3/10 is 30, and false for day 5, where the value is 50.
        /// </summary>
        public virtual bool IsProgress(DateTime d)
        {
            if (this.percent == 100)
                return true;
            long duration = this.endDate.Ticks - this.startDate.Ticks;
            if (duration == 0 || this.percent == 0)
                return false;
            long ticks = d.Ticks - this.startDate.Ticks;
            return 100 * ticks / duration < this.percent;
        }
        /// <summary>
        /// Each predecessor task can be registered only once, because Dictionary.Add throws on a
        /// duplicate key. Registering also subscribes to that task's draw event, so links are
        /// redrawn whenever the predecessor is drawn.
        /// </summary>
        internal void appendPredecessor(Predecessor.Type Type, Task PredecessorTask)
        {
            predecessors.Add(PredecessorTask, new Predecessor(Type, PredecessorTask));
            PredecessorTask.OnDraw += new OnDrawHandler(PredecessorTask_OnDraw);
        }

        internal static Color DependencyColor { get; set; }

        /// <summary>
        /// Draws the connector from the predecessor's bar to this task's bar, then fills a 5-pixel
        /// arrowhead at the last point. Nothing is drawn while the predecessor itself still needs a
        /// redraw, because its rectangle would be stale. The predecessor must have been added
        /// through appendPredecessor, or the dictionary lookup throws.
        /// </summary>
        internal void DrawDependanceLink(Graphics g, Rectangle predRect, Task predTask)
        {
            if (predTask.RedrawRequires)
            {
                return;
            }
            using (Pen pen = new Pen(DependencyColor))
            {
                using (Brush b = new SolidBrush(DependencyColor))
                {
                    Predecessor predecessor = this.predecessors[predTask];
                    Point[] array;
                    Rectangle taskRect = this.Bound;
                    switch (predecessor.Precedence)
                    {
                        case Predecessor.Type.FinishToFinish:
                            array = new Point[4];
                            array[0].X = predRect.Right;
                            array[0].Y = predRect.Top + predRect.Height / 2;
                            // When both tasks end on the same date the elbow sits 8 pixels out
                            // instead of 5, so the vertical segment stands clear of the aligned
                            // bar ends.
                            if (predecessor.Task.GetEndDate() == GetEndDate())
                            {
                                array[1].X = (array[0].X + 8);
                            }
                            else
                            {
                                array[1].X = (array[0].X + 5);
                            }
                            array[1].Y = array[0].Y;
                            array[2].X = (array[1].X);
                            array[2].Y = taskRect.Top + taskRect.Height / 2;
                            array[3].X = taskRect.Right;
                            array[3].Y = array[2].Y;
                            break;
                        case Predecessor.Type.StartToStart:
                            array = new Point[4];
                            array[0].X = predRect.Left;
                            array[0].Y = predRect.Top + predRect.Height / 2;
                            // The same widening as for finish-to-finish, applied on the left side
                            // when both tasks start together.
                            if (predecessor.Task.GetStartDate() == GetStartDate())
                            {
                                array[1].X = array[0].X - 8;
                            }
                            else
                            {
                                array[1].X = array[0].X - 5;
                            }
                            array[1].Y = array[0].Y;
                            array[2].X = (array[1].X);
                            array[2].Y = taskRect.Top + taskRect.Height / 2;
                            array[3].X = taskRect.Left;
                            array[3].Y = array[2].Y;
                            break;
                        case Predecessor.Type.StartToFinish:
                            array = new Point[6];
                            array[0].X = (predRect.Left);
                            array[0].Y = (predRect.Y + predRect.Height / 2);
                            array[1].X = array[0].X - 5;
                            array[1].Y = array[0].Y;
                            // The detour goes 8 pixels down when this task's bar is lower and 8
                            // pixels up otherwise, so the line leaves the predecessor toward this
                            // task before it crosses back to this bar's right end.
                            if (taskRect.Y > predRect.Y)
                            {
                                array[2].Y = array[1].Y + 8;
                            }
                            else
                            {
                                array[2].Y = array[1].Y - 8;
                            }
                            array[2].X = array[1].X;
                            array[3].X = taskRect.Right + 8;
                            array[3].Y = array[2].Y;
                            array[4].X = array[3].X;
                            array[4].Y = taskRect.Top + taskRect.Height / 2;
                            array[5].X = taskRect.Right;
                            array[5].Y = array[4].Y;
                            break;
                        default:
                            array = new Point[3];
                            array[0].X = predRect.Right;
                            array[0].Y = predRect.Top + predRect.Height / 2;
                            // For the default finish-to-start case, the line takes a short 5-pixel
                            // elbow only when this task starts on the day after the predecessor
                            // ends. Otherwise it runs across to this bar's left edge. The vertical
                            // segment stops at this bar's top or bottom edge, depending on which
                            // side the predecessor lies.
                            DateTime date = predecessor.Task.GetEndDate();
                            DateTime newDate = date.AddDays(1);
                            if (newDate.Date == this.GetStartDate().Date)
                            {
                                array[1].X = array[0].X + 5;
                            }
                            else
                            {
                                array[1].X = taskRect.Left;
                            }
                            array[1].Y = array[0].Y;
                            array[2].X = array[1].X;
                            array[2].Y = taskRect.Y > predRect.Y ? taskRect.Top : taskRect.Bottom;
                            break;
                    }
                    g.DrawLines(pen, array);
                    Point arrowPoint = array[array.Length - 1];
                    // Finish-to-finish and start-to-finish end at this bar's right edge, so the
                    // arrow points left. Start-to-start ends at the left edge and points right.
                    // Finish-to-start points down or up toward the bar's edge.
                    if (predecessor.Precedence == Predecessor.Type.FinishToFinish ||
                                            predecessor.Precedence == Predecessor.Type.StartToFinish)
                    {
                        g.FillPolygon(b, new Point[] {
                                         new Point(arrowPoint.X, arrowPoint.Y),
                                         new Point(arrowPoint.X + 5, arrowPoint.Y - 5),
                                         new Point(arrowPoint.X + 5, arrowPoint.Y + 5)});

                    }
                    else if (predecessor.Precedence == Predecessor.Type.StartToStart)
                    {
                        g.FillPolygon(b, new Point[] {
                                         new Point(arrowPoint.X, arrowPoint.Y),
                                         new Point(arrowPoint.X - 5, arrowPoint.Y + 5),
                                         new Point(arrowPoint.X - 5, arrowPoint.Y - 5)});
                    }
                    else if (taskRect.Y > predRect.Y)
                    {
                        g.FillPolygon(b, new Point[] {
                                         new Point(arrowPoint.X, arrowPoint.Y),
                                         new Point(arrowPoint.X - 5, arrowPoint.Y - 5),
                                         new Point(arrowPoint.X + 5, arrowPoint.Y - 5)});
                    }
                    else
                    {
                        g.FillPolygon(b, new Point[] {
                                         new Point(arrowPoint.X, arrowPoint.Y),
                                         new Point(arrowPoint.X + 5, arrowPoint.Y + 5),
                                         new Point(arrowPoint.X - 5, arrowPoint.Y + 5)});
                    }
                }
            }
        }
        internal Rectangle Bound { get; set; }
        /// <summary>
        /// The bar runs through the end date inclusively, which is why a day is added before the
        /// span is measured. Example: start and end on the same day with a DayWidth of 12 gives a
        /// bar 12 pixels wide.
        /// </summary>
        internal void Draw(Graphics g, Point location, int Height, float DayWidth,
                  Color TaskColor, Color ProgressColor)
        {
            int x0 = location.X;
            int y0 = location.Y + Height / 4;
            int x1 = location.X + (int)(this.GetEndDate().AddDays(1).Subtract(this.GetStartDate()).TotalDays * DayWidth);
            int y1 = location.Y + Height - Height / 4;
            Color barColor = this.GetBarColor();
            Color clr = barColor.IsEmpty ? TaskColor : this.GetBarColor();
            using (Brush taskColor = new System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.Percent50, clr, Color.White))
            {
                using (Pen taskPen = new Pen(clr))
                {
                    // Bound keeps the true width, even when that width is zero. The dependency
                    // links and the OnDraw subscribers read it later.
                    Bound = new Rectangle(x0, y0, x1 - x0, y1 - y0);
                    int fillWidth = x1 - x0;
                    // A zero-width fill is widened to 1 pixel so a zero-length bar still shows.
                    if (fillWidth == 0)
                    {
                        fillWidth = 1;
                    }
                    g.FillRectangle(taskColor, x0, y0, fillWidth, (y1 - y0));
                    g.DrawRectangle(taskPen, Bound);
                }
            }
            // The progress colour passed in wins, and the task's own colour is used only when the
            // argument is empty. This is the reverse of the bar colour above, where the task's
            // colour wins.
            Color progressColor = ProgressColor.IsEmpty ? this.GetProgressColor() : ProgressColor;
            using (Brush progColor = new SolidBrush(progressColor))
            {
                // The progress strip is inset 3 pixels at the top and 2 at the bottom so the
                // hatched bar shows around it. Its width is the whole bar's width times percent
                // over 100.
                y0 += 3;
                y1 -= 2;
                int width = (x1 - x0) * this.GetPercent() / 100;
                g.FillRectangle(progColor, x0, y0, width, y1 - y0);
            }
            // The queue is drained under a lock on the list itself. The enqueue in
            // PredecessorTask_OnDraw takes no lock, so the lock only orders access among callers
            // that also lock.
            lock (pendingDrawList)
            {
                foreach (var item in pendingDrawList)
                {
                    this.DrawDependanceLink(g, item.Bound, (Task)item.Sender);
                }
                pendingDrawList.Clear();
            }
            // This is cleared only after the queued links are drawn. DrawDependanceLink runs while
            // the flag is still set, but it checks the predecessor's flag, not this one.
            RedrawRequires = false;
            // The event is raised last, so successors listening to this task get the Bound that
            // was just set. A successor that still needs its own redraw queues the event and does
            // not draw.
            FireOnDraw(g, this.Bound);
        }
        public void Invalidate()
        {
            RedrawRequires = true;
        }
        /// <summary>
        /// When this task still has to be redrawn, the predecessor's draw event is queued instead
        /// of drawn. Draw then replays the queue after it has set a fresh Bound. Drawing at once
        /// would use a stale rectangle for this task.
        /// </summary>
        void PredecessorTask_OnDraw(Task sender, OnDrawEventArgs e)
        {
            if (RedrawRequires)
            {
                pendingDrawList.Add(e);
            }
            else
            {
                DrawDependanceLink(e.Graphics, e.Bound, sender);
            }
        }
        private event OnDrawHandler OnDraw;
        internal void FireOnDraw(Graphics g, Rectangle bound)
        {
            if (OnDraw != null)
            {
                OnDrawEventArgs e = new OnDrawEventArgs();
                e.Graphics = g;
                e.Bound = bound;
                e.Sender = this;
                OnDraw(this, e);
            }
        }
    }
}
