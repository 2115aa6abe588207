/*
 * Workflow events, numbered 0 to 8 in declaration order from OnActivate to OnVote.
 */
namespace Aras.Server.Core {
    internal enum WorkflowEvent {
        OnActivate,
        OnAssign,
        OnClose,
        OnDelegate,
        OnDue,
        OnEscalate,
        OnRefuse,
        OnRemind,
        OnVote
    }
}
