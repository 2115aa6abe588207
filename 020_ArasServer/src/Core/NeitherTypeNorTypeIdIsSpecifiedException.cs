/*
 * Exception for an item request that names neither a type nor a type id. Only the internal
 * constructor attaches the Server.NeitherTypeNorTypeIdIsSpecifiedException fault code and an item
 * detail. The public constructors carry plain messages.
 */
using System;
using System.Xml;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public class NeitherTypeNorTypeIdIsSpecifiedException : InnovatorServerException
  {
    internal NeitherTypeNorTypeIdIsSpecifiedException(string faultString, IExceptionDetail itemDetails) : base(new System.Xml.XmlQualifiedName("Server.NeitherTypeNorTypeIdIsSpecifiedException", "SOAP-ENV"), faultString, itemDetails) { }

    public NeitherTypeNorTypeIdIsSpecifiedException()
    {
    }

    protected NeitherTypeNorTypeIdIsSpecifiedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public NeitherTypeNorTypeIdIsSpecifiedException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }

    public NeitherTypeNorTypeIdIsSpecifiedException(string message)
      : base(message)
    {
    }
  }
}
