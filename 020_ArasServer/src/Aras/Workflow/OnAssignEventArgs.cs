/*
 * Event data for an activity's OnAssign event, carrying no assignment.
 */
#nullable disable
namespace Aras.Workflow;

public class OnAssignEventArgs : WorkflowEventArgs
{
  internal OnAssignEventArgs(WorkflowProcessActivity activity)
    : base(activity, WorkflowEvent.OnAssign)
  {
  }
}
