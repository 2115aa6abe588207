namespace Aras.Server.Core
{
    /// <summary>
    /// The kind of event a server method runs for; each kind has its own method interface and
    /// event data. The names are also the event names of system events.
    /// </summary>
    internal enum EventSpecificData
    {
        None,
        OnGet,
        OnAfterAdd,
        OnBeforeUpdate,
        OnAfterUpdate,
        OnAfterVersion,
        OnBeforeDelete,
        OnAfterDelete,
        OnAfterCopy,
        OnActivate,
        OnAssign,
        OnClose,
        OnDelegate,
        OnDue,
        OnEscalate,
        OnRefuse,
        OnRemind,
        OnVote,
        SuccessfulLogin,
        FailedLogin,
        Logout
    }
}
