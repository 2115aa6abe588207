/*
 * General database failure exception. It derives directly from Exception rather than
 * InnovatorServerException, so it carries no fault code or fault detail of its own.
 */
using System;

namespace Aras.Server.Core
{
  [Serializable()]
  public class InnovatorDatabaseException : Exception
  {
    public InnovatorDatabaseException(string msg) : base(msg)
    {
    }

    public InnovatorDatabaseException(string msg, Exception innerException) : base(msg, innerException)
    {
    }

    public InnovatorDatabaseException() { }


    protected InnovatorDatabaseException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }
  }
}
