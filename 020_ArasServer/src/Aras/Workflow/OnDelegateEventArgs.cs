/*
 * Event data for delegating an activity assignment, carrying the current assignment, the new
 * assignment and the delegate target. The second constructor lets escalation and refusal reuse
 * this data with their own event type.
 */
namespace Aras.Workflow;

public class OnDelegateEventArgs : WorkflowEventArgs
{
  internal OnDelegateEventArgs(
    WorkflowProcessActivity activity,
    ActivityAssignment assignment,
    ActivityAssignment toAssignment,
    string delegateTo)
    : this(activity, WorkflowEvent.OnDelegate, assignment, toAssignment, delegateTo)
  {
  }

  internal OnDelegateEventArgs(
    WorkflowProcessActivity activity,
    WorkflowEvent eventType,
    ActivityAssignment activityAssignment,
    ActivityAssignment toActivityAssignment,
    string delegateTo)
    : base(activity, eventType, activityAssignment, toActivityAssignment, delegateTo)
  {
  }

  public ActivityAssignment CurrentAssignment => base.CurrentAssignment;

  public ActivityAssignment NewAssignment => base.NewAssignment;

  internal override void AddRequiredPropertiesToItem(System.Xml.XmlElement item)
  {
    base.AddRequiredPropertiesToItem(item);
    if (this.CurrentAssignment != null)
      Aras.Server.Core.XML.SetItemProperty(item, "AssignmentId", this.CurrentAssignment.Id);
    // NewAssignment must be non-null here, because its Id is read without a check, while a null
    // CurrentAssignment only omits AssignmentId.
    Aras.Server.Core.XML.SetItemProperty(item, "ToAssignmentId", this.NewAssignment.Id);
  }
}
