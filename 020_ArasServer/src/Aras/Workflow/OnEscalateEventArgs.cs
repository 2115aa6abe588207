/*
 * Escalation event data that reuses the delegate layout, with the OnEscalate type and no delegate
 * target.
 */
namespace Aras.Workflow;

public class OnEscalateEventArgs : OnDelegateEventArgs
{
  internal OnEscalateEventArgs(
    WorkflowProcessActivity activity,
    ActivityAssignment currentAssignment,
    ActivityAssignment newAssignment)
    : base(activity, WorkflowEvent.OnEscalate, currentAssignment, newAssignment, null)
  {
  }
}
