/*
 * Refusal event data that reuses the delegate layout, with the OnRefuse type and no delegate
 * target.
 */
namespace Aras.Workflow;

public class OnRefuseEventArgs : OnDelegateEventArgs
{
  internal OnRefuseEventArgs(
    WorkflowProcessActivity activity,
    ActivityAssignment currentAssignment,
    ActivityAssignment newAssignment)
    : base(activity, WorkflowEvent.OnRefuse, currentAssignment, newAssignment, null)
  {
  }
}
