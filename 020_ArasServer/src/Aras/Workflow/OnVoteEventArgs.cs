/*
 * Event data for a vote on an activity, holding the assignment and the paths offered for the vote.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;

#nullable disable
namespace Aras.Workflow;

public class OnVoteEventArgs : WorkflowEventArgs
{
  private readonly WorkflowProcessPath[] _pathsToVote;

  internal OnVoteEventArgs(
    WorkflowProcessActivity currentActivity,
    ActivityAssignment currentAssignment,
    WorkflowProcessPath[] pathsToVote)
    : base(currentActivity, WorkflowEvent.OnVote, currentAssignment, null, null)
  {
    this._pathsToVote = pathsToVote;
  }

  internal override void AddRequiredPropertiesToItem(System.Xml.XmlElement item)
  {
    base.AddRequiredPropertiesToItem(item);
    // Only the first path is written, so pathsToVote needs at least one element when the item is
    // built. A null CurrentAssignment leaves out AssignmentId.
    Aras.Server.Core.XML.SetItemProperty(item, "Path", this.VotePaths[0].Name);
    if (this.CurrentAssignment == null)
      return;
    Aras.Server.Core.XML.SetItemProperty(item, "AssignmentId", this.CurrentAssignment.Id);
  }

  public IList<WorkflowProcessPath> VotePaths
  {
    get
    {
      // Each call wraps the stored array in a new read-only view. Changes to the array itself show
      // through, and a null array makes the wrapper constructor throw.
      return (IList<WorkflowProcessPath>) new ReadOnlyCollection<WorkflowProcessPath>((IList<WorkflowProcessPath>) this._pathsToVote);
    }
  }

  public ActivityAssignment CurrentAssignment => base.CurrentAssignment;
}
