/*
 * Event data for an assignment reminder. It writes AssignmentId after the base event name, reading
 * CurrentAssignment.Id without a null check, so an assignment must be supplied.
 */
namespace Aras.Workflow;

public class OnRemindEventArgs : WorkflowEventArgs
{
  internal OnRemindEventArgs(WorkflowProcessActivity activity, ActivityAssignment assignment)
    : base(activity, WorkflowEvent.OnRemind, assignment, null, null)
  {
  }

  public ActivityAssignment CurrentAssignment => base.CurrentAssignment;

  internal override void AddRequiredPropertiesToItem(System.Xml.XmlElement item)
  {
    base.AddRequiredPropertiesToItem(item);
    Aras.Server.Core.XML.SetItemProperty(item, "AssignmentId", this.CurrentAssignment.Id);
  }
}
