/*
 * Exception for an item that could not be found. Its fault-coded constructor takes a
 * FailedItemDetails, not just any detail, together with an inner exception.
 */
using System;
using System.Xml;
using System.Runtime.Serialization;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
  [Serializable()]
  public sealed class ItemNotFoundException : InnovatorServerException
  {

    internal ItemNotFoundException(string faultString, FailedItemDetails failedItem, System.Exception innerException)
      : base(new System.Xml.XmlQualifiedName("Server.ItemNotFoundException", "SOAP-ENV"), faultString, failedItem, innerException)
    {
    }

    /// <summary>
    /// Builds the message from this class's key and the item type name, and passes no inner
    /// exception. The detail's type is read before construction, so failedItemDetails must not be
    /// null.
    /// </summary>
    internal static ItemNotFoundException Create(IErrorLookup errLookup, FailedItemDetails failedItemDetails)
    {
      var faultString = errLookup.Lookup("Aras.Server.Core.ItemNotFoundException", failedItemDetails.Type);
      return new ItemNotFoundException(faultString, failedItemDetails, null);
    }

    public ItemNotFoundException()
    {
    }

    private ItemNotFoundException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public ItemNotFoundException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }

    public ItemNotFoundException(string message)
      : base(message)
    {
    }

  }
}
