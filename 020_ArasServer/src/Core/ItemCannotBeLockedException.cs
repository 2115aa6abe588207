/*
 * Exception raised when an item cannot be locked. The internal constructor sets the
 * Server.ItemCannotBeLockedException fault code and attaches the failed item detail. There is no
 * Create factory, so callers supply the message text themselves.
 */
using System;
using System.Xml;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public sealed class ItemCannotBeLockedException : InnovatorServerException
  {

    internal ItemCannotBeLockedException(string faultString, IExceptionDetail failedItem) : base(new System.Xml.XmlQualifiedName("Server.ItemCannotBeLockedException", "SOAP-ENV"), faultString, failedItem)
    {
    }


    public ItemCannotBeLockedException()
    {
    }

    private ItemCannotBeLockedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public ItemCannotBeLockedException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }

    public ItemCannotBeLockedException(string message)
      : base(message)
    {
    }
  }
}
