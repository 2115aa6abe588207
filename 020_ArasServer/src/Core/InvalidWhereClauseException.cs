/*
 * Exception for a where clause the server rejects. Its fault message also lists the messages of
 * nested errors.
 */
using System;
using System.Text;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [System.Serializable()]
  public class InvalidWhereClauseException : InnovatorServerException
  {

    public InvalidWhereClauseException(string faultMessage, System.Exception innerException)
      : base(new System.Xml.XmlQualifiedName("Server.InvalidWhereClauseException", "SOAP-ENV"), InlineInnerExceptionMessage(faultMessage, innerException), innerException)
    {
    }



    /// <summary>
    /// Starts with the fault string, then adds the message of each exception below ex, one per
    /// line; ex's own message is not added. For A wrapping B wrapping C, the result is the fault
    /// string, then B's message, then C's. A null ex gives only the fault string.
    /// </summary>
    private static string InlineInnerExceptionMessage(string faultString, Exception ex)
    {
      var sb = new StringBuilder();
      sb.AppendLine(faultString);
      for (; ex?.InnerException != null; ex = ex.InnerException)
      {
        sb.AppendLine(ex.InnerException.Message);
      }

      return sb.ToString();
    }

    public InvalidWhereClauseException()
    {
    }

    protected InvalidWhereClauseException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
    : base(info, context)
    {
    }

    public InvalidWhereClauseException(string message)
    : base(message)
    {
    }
  }
}
