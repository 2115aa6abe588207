/*
 * Declares the COM dispatch interfaces through which script drives the project chart and receives
 * its events. IProjectTreeComEvents is the outgoing event set, and its grid methods match
 * GridContainer's delegates. The incoming interfaces expose the tree, its tasks and their
 * dependencies. ITaskComIncoming returns further task and dependency interfaces, so script can
 * walk the model from one object. IInvaldatingControl is a plain .NET interface with no COM
 * attributes.
 */
using System;
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
    #region IProjectTreeComEvents
    /// <summary>
    /// The fixed Guid is the interface's COM identity, so changing it breaks clients bound to it.
    /// InterfaceIsIDispatch lets script call its members late, by name or DispId.
    /// </summary>
    [Guid("581FDBD2-BCC3-4AB9-9682-68452ECD62F0"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface IProjectTreeComEvents
    {
        /// <summary>
        /// Script handlers are matched by these DispIds, so each number must stay with its method.
        /// </summary>
        [DispId(1)]
        void OnStart();
        [DispId(2)]
        void GridClick(string rowID, int column);
        /// <summary>
        /// Returns object so the host can hand back a value for the edited cell. GridContainer
        /// raises it with type EditCellStart (0) for a double-click edit.
        /// </summary>
        [DispId(3)]
        object GridEditCell(int type, string rowID, int column);
        [DispId(4)]
        void GridMenuClick(string menuItem, string menuRowID, int menuColumnPosition);
        /// <summary>
        /// The point argument is itself a COM interface, and GridContainer.OnGridMenuInit passes it
        /// through unchanged.
        /// </summary>
        [DispId(5)]
        bool GridMenuInit(string menuRowID, int menuColumnPosition, IPointWrapperComIncoming p);
    }
    #endregion

    #region IProjectTreeComIncoming
    /// <summary>
    /// These members carry no DispId attributes, so COM assigns their dispatch ids.
    /// </summary>
    [Guid("A81B0244-53CB-4DD6-A975-79ACED506492"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface IProjectTreeComIncoming
    {
        string XML { get; set; }
        string DELIM { get; set; }
        void Load(string xml);
        void SetDelta(string value);
        string GetVisibleItemsIds();
        bool IsWbsVisible(string visibleItems, Wbs wbs);
        bool IsTaskVisible(string visibleItems, Task t);
        Project GetProject();
        void ExpandAll();
        void CollapseAll();
    }
    #endregion

    #region ITaskComIncoming
    [Guid("E2A2065B-BC85-45C5-B99D-F77B5B72A200"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface ITaskComIncoming
    {
        string GetId();
        string GetName();
        string GetDisplayName();
        void SetStartDate(DateTime value);
        DateTime GetStartDate();
        void SetEndDate(DateTime value);
        DateTime GetEndDate();
        void SetDuration(int value);
        int GetDuration();
        void SetWorkingDuration(int value);
        int GetWorkingDuration();
        /// <summary>
        /// Returns the time unit as a Times_Fields value: DAY, WEEK, MONTH, QUARTER or YEAR.
        /// </summary>
        Times_Fields GetDelta();
        void SetUserData(object value);
        object GetUserData();
        ITaskComIncoming GetParentTask();
        int GetChildTaskCount();
        ITaskComIncoming GetChildTask(int i);
        ITaskComIncoming GetTask(int id);
        ITaskComIncoming AddNextTask(string label);
        void SetSelected(bool value);
        bool GetSelected();
        /// <summary>
        /// The milestone flag is an int rather than a bool, and SetIsMilestone takes the same int.
        /// </summary>
        int GetIsMilestone();
        void SetIsMilestone(int val);
        string GetPredecessor();
        void SetPredecessor(string val);
        string GetAssigned();
        void SetAssigned(string val);
        string GetNum();
        void SetNum(string val);
        void SetPercent(int value);
        int GetPercent();
        void SetDeliverable(string value);
        string GetDeliverable();
        /// <summary>
        /// Gives back a dependency whose GetStartTask and GetEndTask return the two tasks it links.
        /// </summary>
        IDependencyComIncoming AddDependency(ITaskComIncoming t);
        IDependencyComIncoming GetDependency(int id);
        IDependencyComIncoming GetSelectedDependency();
        void UpdateProperties(string bgColor, string selBgColor, string textColor, string selTextColor, string font);
    }
    #endregion

    #region IDependencyComIncoming
    [Guid("5ACB74D1-FE04-4AAD-A122-4443E7A95280"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface IDependencyComIncoming
    {
        ITaskComIncoming GetStartTask();
        ITaskComIncoming GetEndTask();
    }
    #endregion

    /// <summary>
    /// An item of the chart that is drawn again on the next paint once it is invalidated.
    /// </summary>
    public interface IInvaldatingControl
    {
        void Invalidate();
    }
}
