/*
 * Exception for a request that lacks the criteria needed to find an item. Both fault-coded
 * constructors use the Server.MissingCriteriaException code.
 */
using System;
using System.Xml;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public class MissingCriteriaException : InnovatorServerException
  {
    public MissingCriteriaException(string faultMessage) : base(new System.Xml.XmlQualifiedName("Server.MissingCriteriaException", "SOAP-ENV"), faultMessage) { }

    /// <summary>
    /// Internal variant that also attaches an item detail to the fault. The public string
    /// constructor above carries only the message.
    /// </summary>
    internal MissingCriteriaException(string faultString, IExceptionDetail itemDetails) : base(new System.Xml.XmlQualifiedName("Server.MissingCriteriaException", "SOAP-ENV"), faultString, itemDetails) { }

    public MissingCriteriaException()
    {
    }

    protected MissingCriteriaException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public MissingCriteriaException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }
  }
}
