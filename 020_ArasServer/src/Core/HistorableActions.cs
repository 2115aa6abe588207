namespace Aras.Server.Core
{
    /// <summary>
    /// Actions that history records; each name, in lower case, is the name of a History Action.
    /// The actions before AddFileToLifeCycleState are raised by the server itself, the others may be
    /// requested through the AddHistory action.
    /// </summary>
    internal enum HistorableActions
    {
        Add,
        Update,
        UpdateItem,
        Delete,
        Promote,
        ResetLifeCycleState,
        SetDefaultLifecycle,
        AddFileToLifeCycleState,
        FormView,
        FormCustomAction
    }
}
