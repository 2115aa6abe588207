/*
 * Declares the contracts for server-side workflow event handlers, one interface per event, and an
 * internal enum naming the same nine events. Every interface has one void FNCMethod that takes the
 * server connection, an input XmlDocument, that event's own args type and an output XmlDocument.
 * Because the method returns nothing, a handler reports results by writing into the outDom it is
 * handed. The interfaces differ only in the event args type, which fixes the handler shape for
 * each event.
 */
using Aras.IOM;
using System.Xml;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Workflow
{
  public interface IOnActivateServerMethod
  {
    /// <summary>
    /// Suppresses the CA1709 casing rule for the FNC prefix; the same attribute repeats on each
    /// interface's method.
    /// </summary>
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
    void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, OnActivateEventArgs eventData, XmlDocument outDom);
  }

  public interface IOnAssignServerMethod
  {
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
    void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, OnAssignEventArgs eventData, XmlDocument outDom);
  }

  public interface IOnCloseServerMethod
  {
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
    void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, OnCloseEventArgs eventData, XmlDocument outDom);
  }

  public interface IOnDelegateServerMethod
  {
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
    void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, OnDelegateEventArgs eventData, XmlDocument outDom);
  }

  public interface IOnDueServerMethod
  {
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
    void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, OnDueEventArgs eventData, XmlDocument outDom);
  }

  public interface IOnEscalateServerMethod
  {
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
    void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, OnEscalateEventArgs eventData, XmlDocument outDom);
  }

  public interface IOnRefuseServerMethod
  {
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
    void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, OnRefuseEventArgs eventData, XmlDocument outDom);
  }

  public interface IOnRemindServerMethod
  {
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
    void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, OnRemindEventArgs eventData, XmlDocument outDom);
  }

  public interface IOnVoteServerMethod
  {
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
    void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, OnVoteEventArgs eventData, XmlDocument outDom);
  }

  /// <summary>
  /// Members take implicit values 0 to 8 in declaration order, OnActivate = 0 through OnVote = 8,
  /// matching the order of the interfaces above; inserting a member shifts every later value.
  /// </summary>
  internal enum WorkflowEvent : int
  {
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
