/*
 * Exception for an invalid super user id. The fault code name passed by the single-string
 * constructor spells "ID" in capitals, unlike the class name, so code matching on that fault code
 * must use that spelling.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public class InvalidSuperUserIdException : InnovatorServerException
  {
    public InvalidSuperUserIdException(string faultMessage) : base(new System.Xml.XmlQualifiedName("Server.InvalidSuperUserIDException", "SOAP-ENV"), faultMessage)
    {
    }

    public InvalidSuperUserIdException()
    {
    }

    protected InvalidSuperUserIdException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public InvalidSuperUserIdException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }
  }
}
