/*
 * Authentication broker validation failure for a token whose format cannot be accepted.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [System.Serializable()]
  public class WrongTokenFormatException : AuthenticationBrokerValidationException
  {
    /// <summary>
    /// Always returns this fixed text, so the message given to a constructor is not what Message
    /// reports.
    /// </summary>
    public override string Message
    {
      get { return "Wrong token format"; }
    }

    protected WrongTokenFormatException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public WrongTokenFormatException(string message)
      : base(message)
    {
    }

    public WrongTokenFormatException(string message, System.Exception exception)
      : base(message, exception)
    {
    }

    public WrongTokenFormatException()
    {
    }
  }
}
