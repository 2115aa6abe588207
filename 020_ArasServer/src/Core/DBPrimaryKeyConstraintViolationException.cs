/*
 * Wraps a database primary key violation in a server exception.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public class DBPrimaryKeyConstraintViolationException : InnovatorServerException
  {
    /// <summary>
    /// Only code in this assembly can wrap a database error this way. It uses the general server
    /// fault code and a fixed English message, and keeps the original error as the inner exception
    /// for diagnosis.
    /// </summary>
    internal DBPrimaryKeyConstraintViolationException(System.Exception innerException)
      : base(FaultCodes.Aras_GeneralServerFault, "Violation of PRIMARY KEY constraint.", innerException)
    {
    }

    protected DBPrimaryKeyConstraintViolationException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public DBPrimaryKeyConstraintViolationException(string message)
      : base(message)
    {
    }

    public DBPrimaryKeyConstraintViolationException(string message, System.Exception exception)
      : base(message, exception)
    {
    }

    public DBPrimaryKeyConstraintViolationException()
    {
    }
  }
}
