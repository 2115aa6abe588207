/*
 * Event data for an activity's OnActivate event, carrying no assignment.
 */
#nullable disable
namespace Aras.Workflow;

public class OnActivateEventArgs : WorkflowEventArgs
{
  internal OnActivateEventArgs(WorkflowProcessActivity activity)
    : base(activity, WorkflowEvent.OnActivate)
  {
  }
}
