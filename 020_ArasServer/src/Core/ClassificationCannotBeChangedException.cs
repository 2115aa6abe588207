/*
 * Exception raised when an item's classification may not be changed. The internal constructor sets
 * the Server.ClassificationCannotBeChanged fault code and attaches the failed item detail. The
 * public constructors carry plain messages, and the protected one rebuilds a serialized instance.
 */
using System;
using System.Xml;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public class ClassificationCannotBeChangedException : InnovatorServerException
  {
    internal ClassificationCannotBeChangedException(string faultString, IExceptionDetail failedItem) : base(new System.Xml.XmlQualifiedName("Server.ClassificationCannotBeChanged", "SOAP-ENV"), faultString, failedItem)
    {
    }

    protected ClassificationCannotBeChangedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public ClassificationCannotBeChangedException(string message)
      : base(message)
    {
    }

    public ClassificationCannotBeChangedException(string message, System.Exception exception)
      : base(message, exception)
    {
    }

    public ClassificationCannotBeChangedException()
    {
    }
  }
}
