/*
 * Authentication broker validation failure raised when the user lacks permission for a file.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [Serializable()]
  public class PermissionsException : AuthenticationBrokerValidationException
  {
    /// <summary>
    /// Always returns this fixed text, whatever message a constructor received.
    /// </summary>
    public override string Message
    {
      get { return "User hasn't enough permissions for this file"; }
    }

    protected PermissionsException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }
    public PermissionsException(string message)
      : base(message)
    {
    }

    public PermissionsException(string message, System.Exception exception)
      : base(message, exception)
    {
    }

    public PermissionsException()
    {
    }
  }
}
