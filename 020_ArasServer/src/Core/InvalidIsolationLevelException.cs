/*
 * Exception for an isolation level the server does not accept. The single-string constructor
 * attaches the Server.InvalidIsolationLevelException fault code. Because the class is sealed, its
 * serialization constructor is private.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public sealed class InvalidIsolationLevelException : InnovatorServerException
  {
    public InvalidIsolationLevelException(string faultMessage) : base(new System.Xml.XmlQualifiedName("Server.InvalidIsolationLevelException", "SOAP-ENV"), faultMessage)
    {
    }

    public InvalidIsolationLevelException() { }

    private InvalidIsolationLevelException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public InvalidIsolationLevelException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }
  }
}
