/*
 * Exception signalling that an item has no current state. The single-string constructor passes its
 * text as the fault message, under a fault code name that ends in ".vb". Code that matches on this
 * fault code must compare against that exact string.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public class CurrentStateIsNullException : InnovatorServerException
  {
    public CurrentStateIsNullException(string faultMessage) : base(new  System.Xml.XmlQualifiedName("Server.CurrentStateIsNullException.vb", "SOAP-ENV"), faultMessage)
    {
    }

    protected CurrentStateIsNullException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public CurrentStateIsNullException(string message, System.Exception exception)
      : base(message, exception)
    {
    }

    public CurrentStateIsNullException() { }
  }
}
