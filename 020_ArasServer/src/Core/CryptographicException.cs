/*
 * Exception for cryptographic failures in the server. Only the single-string constructor sets the
 * Server.CryptographicException fault code. The message-and-inner and parameterless constructors
 * pass no fault code.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public class CryptographicException : InnovatorServerException
  {
    public CryptographicException(string faultMessage) : base(new System.Xml.XmlQualifiedName("Server.CryptographicException", "SOAP-ENV"), faultMessage)
    {
    }

    protected CryptographicException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public CryptographicException(string message, System.Exception exception)
      : base(message, exception)
    {
    }

    public CryptographicException() { }
  }
}
