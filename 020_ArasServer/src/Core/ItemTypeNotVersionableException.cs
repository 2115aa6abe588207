/*
 * Exception for a version operation on an item type that is not versionable. The single-string
 * constructor attaches the Server.ItemTypeNotVersionableException fault code. Because the class is
 * sealed, its serialization constructor is private.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public sealed class ItemTypeNotVersionableException : InnovatorServerException
  {
    public ItemTypeNotVersionableException(string faultMessage) : base(new System.Xml.XmlQualifiedName("Server.ItemTypeNotVersionableException", "SOAP-ENV"), faultMessage)
    {
    }

    public ItemTypeNotVersionableException()
    {
    }

    private ItemTypeNotVersionableException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public ItemTypeNotVersionableException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }
  }
}
