/*
 * Base event data for workflow events: it holds the activity, the event type, the current and new
 * assignments and the delegate target. AddRequiredPropertiesToItem writes only the event name as
 * WorkflowEvent. Subclasses override it, call this base version first, and then add their
 * assignment ids, and they expose the assignments through same-named public properties that read
 * these values.
 */
#nullable disable
namespace Aras.Workflow;

public class WorkflowEventArgs
{
  private readonly WorkflowProcessActivity _activity;
  private readonly WorkflowEvent _event;
  private readonly string _delegateTo;
  private readonly ActivityAssignment _assignment;
  private readonly ActivityAssignment _toAssignment;

  /// <summary>
  /// Used by events with no assignment, leaving both assignments and the delegate target null.
  /// </summary>
  internal WorkflowEventArgs(WorkflowProcessActivity activity, WorkflowEvent eventType)
    : this(activity, eventType, null, null, null)
  {
  }

  internal WorkflowEventArgs(
    WorkflowProcessActivity activity,
    WorkflowEvent eventType,
    ActivityAssignment activityAssignment,
    ActivityAssignment toActivityAssignment,
    string delegateTo)
  {
    this._activity = activity;
    this._event = eventType;
    this._assignment = activityAssignment;
    this._toAssignment = toActivityAssignment;
    this._delegateTo = delegateTo;
  }

  internal virtual void AddRequiredPropertiesToItem(System.Xml.XmlElement item)
  {
    Aras.Server.Core.XML.SetItemProperty(item, "WorkflowEvent", this.EventName);
  }

  internal WorkflowProcessActivity Activity => this._activity;

  internal string DelegateTo => this._delegateTo;

  internal virtual ActivityAssignment CurrentAssignment => this._assignment;

  internal virtual ActivityAssignment NewAssignment => this._toAssignment;

  internal string EventName => Aras.Server.Core.Workflow.WorkflowEventToString(this._event);

  internal WorkflowEvent EventType => this._event;
}
