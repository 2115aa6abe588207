/*
 * Exception for an item that is not allowed for a version. The single-string constructor attaches
 * the Server.ItemNotAllowedForVersionException fault code, and the other constructors carry plain
 * messages or restore serialized state.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public class ItemNotAllowedForVersionException : InnovatorServerException
  {
    public ItemNotAllowedForVersionException(string faultMessage) : base(new System.Xml.XmlQualifiedName("Server.ItemNotAllowedForVersionException", "SOAP-ENV"), faultMessage)
    {
    }

    public ItemNotAllowedForVersionException()
    {
    }

    protected ItemNotAllowedForVersionException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public ItemNotAllowedForVersionException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }
  }
}
