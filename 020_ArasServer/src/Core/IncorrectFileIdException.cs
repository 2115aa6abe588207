/*
 * Authentication broker validation failure for a token that does not match the requested file id.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [System.Serializable()]
  public class IncorrectFileIdException : AuthenticationBrokerValidationException
  {
    /// <summary>
    /// Always returns this fixed text, so any message passed to a constructor is not what Message
    /// reports.
    /// </summary>
    public override string Message
    {
      get { return "Wrong token for this fileId"; }
    }

    protected IncorrectFileIdException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public IncorrectFileIdException(string message)
      : base(message)
    {
    }

    public IncorrectFileIdException(string message, System.Exception exception)
      : base(message, exception)
    {
    }

    public IncorrectFileIdException()
    {
    }
  }
}
