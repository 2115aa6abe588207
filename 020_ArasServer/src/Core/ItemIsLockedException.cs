/*
 * Exception reporting that an item is locked, with the Server.ItemIsLockedException fault code and
 * the failed item attached as detail.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public sealed class ItemIsLockedException : InnovatorServerException
  {
    /// <summary>
    /// Localizes the message with this class's key and the item type name, and reuses the given
    /// FailedItemDetails as the fault detail.
    /// </summary>
    internal static ItemIsLockedException Create(IErrorLookup errLookup, FailedItemDetails failedItemDetails)
    {
      return new ItemIsLockedException(errLookup.Lookup("Aras.Server.Core.ItemIsLockedException", failedItemDetails.Type), failedItemDetails);
    }

    internal ItemIsLockedException(string faultString, IExceptionDetail failedItem) : base(new System.Xml.XmlQualifiedName("Server.ItemIsLockedException", "SOAP-ENV"), faultString, failedItem)
    {
    }

    public ItemIsLockedException()
    {
    }

    private ItemIsLockedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public ItemIsLockedException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }

    public ItemIsLockedException(string message)
      : base(message)
    {
    }
  }
}
