/*
 * Event data for closing an activity assignment. It writes the assignment's id to the item as
 * AssignmentId after the base event name, and skips that property when no assignment was given.
 */
namespace Aras.Workflow;

public class OnCloseEventArgs : WorkflowEventArgs
{
  internal OnCloseEventArgs(WorkflowProcessActivity activity, ActivityAssignment assignment)
    : base(activity, WorkflowEvent.OnClose, assignment, null, null)
  {
  }

  public ActivityAssignment CurrentAssignment => base.CurrentAssignment;

  internal override void AddRequiredPropertiesToItem(System.Xml.XmlElement item)
  {
    base.AddRequiredPropertiesToItem(item);
    if (this.CurrentAssignment == null)
      return;
    Aras.Server.Core.XML.SetItemProperty(item, "AssignmentId", this.CurrentAssignment.Id);
  }
}
