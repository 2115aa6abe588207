/*
 * Exception for an item held under a lock by another user. It carries the failed item so that the
 * fault detail identifies which item is blocked.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public sealed class ItemIsLockedBySomeoneElseException : InnovatorServerException
  {
    /// <summary>
    /// Builds the localized message from this class's key and the failed item's type name. The same
    /// FailedItemDetails object becomes the fault detail, which keeps the text and the detail
    /// consistent.
    /// </summary>
    internal static ItemIsLockedBySomeoneElseException Create(IErrorLookup errLookup, FailedItemDetails failedItemDetails)
    {
      return new ItemIsLockedBySomeoneElseException(errLookup.Lookup("Aras.Server.Core.ItemIsLockedBySomeoneElseException", failedItemDetails.Type), failedItemDetails);
    }

    internal ItemIsLockedBySomeoneElseException(string faultString, IExceptionDetail failedItem) : base(new System.Xml.XmlQualifiedName("Server.ItemIsLockedBySomeoneElseException", "SOAP-ENV"), faultString, failedItem)
    {
    }

    public ItemIsLockedBySomeoneElseException()
    {
    }

    private ItemIsLockedBySomeoneElseException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public ItemIsLockedBySomeoneElseException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }

    public ItemIsLockedBySomeoneElseException(string message)
      : base(message)
    {
    }
  }
}
