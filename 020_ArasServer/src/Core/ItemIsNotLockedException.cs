/*
 * Exception for an operation that needs an item to be locked when it is not. The exception carries
 * the Server.ItemIsNotLockedException fault code.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public sealed class ItemIsNotLockedException : InnovatorServerException
  {
    /// <summary>
    /// Localizes the message with this class's key and the failed item's type name, then attaches
    /// the same details object as the fault detail.
    /// </summary>
    internal static ItemIsNotLockedException Create(IErrorLookup errLookup, FailedItemDetails failedItemDetails)
    {
      return new ItemIsNotLockedException(errLookup.Lookup("Aras.Server.Core.ItemIsNotLockedException", failedItemDetails.Type), failedItemDetails);
    }

    internal ItemIsNotLockedException(string faultString, IExceptionDetail failedItem) : base(new System.Xml.XmlQualifiedName("Server.ItemIsNotLockedException", "SOAP-ENV"), faultString, failedItem)
    {
    }

    public ItemIsNotLockedException()
    {
    }

    private ItemIsNotLockedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public ItemIsNotLockedException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }

    public ItemIsNotLockedException(string message)
      : base(message)
    {
    }
  }
}
