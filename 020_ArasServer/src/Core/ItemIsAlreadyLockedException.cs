/*
 * Exception for an attempt to lock an item that is already locked. It carries the failed item so
 * that the fault detail identifies which item it was.
 */
using System;
using System.Xml;
using System.Runtime.Serialization;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
  [Serializable()]
  public sealed class ItemIsAlreadyLockedException : InnovatorServerException
  {

    /// <summary>
    /// Looks up the localized message under this class's key, with the item type name as its
    /// argument. It then passes the same FailedItemDetails as the fault detail, so the message and
    /// the detail name the same type.
    /// </summary>
    internal static ItemIsAlreadyLockedException Create(IErrorLookup errLookup, FailedItemDetails failedItemDetails)
    {
      return new ItemIsAlreadyLockedException(
        errLookup.Lookup("Aras.Server.Core.ItemIsAlreadyLockedException", failedItemDetails.Type), failedItemDetails);
    }

    internal ItemIsAlreadyLockedException(string faultString, IExceptionDetail failedItem) : base(new System.Xml.XmlQualifiedName("Server.ItemIsAlreadyLockedException", "SOAP-ENV"), faultString, failedItem)
    {
    }

    public ItemIsAlreadyLockedException()
    {
    }

    private ItemIsAlreadyLockedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public ItemIsAlreadyLockedException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }

    public ItemIsAlreadyLockedException(string message)
      : base(message)
    {
    }
  }
}
