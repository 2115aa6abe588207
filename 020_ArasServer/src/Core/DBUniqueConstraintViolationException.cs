/*
 * Wraps a database unique key violation. ExceptionNormalizer.GetValidException recognises this
 * type and replaces it with a PropertiesAreNotUniqueException that lists the item's keyed
 * properties.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{

  [Serializable()]
  public class DBUniqueConstraintViolationException : InnovatorServerException
  {

    /// <summary>
    /// Uses the general server fault code and a fixed message, and keeps the database error as the
    /// inner exception.
    /// </summary>
    internal DBUniqueConstraintViolationException(System.Exception innerException)
      : base(FaultCodes.Aras_GeneralServerFault, "Violation of UNIQUE KEY constraint.", innerException)
    {
    }
    protected DBUniqueConstraintViolationException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public DBUniqueConstraintViolationException(string message)
      : base(message)
    {
    }

    public DBUniqueConstraintViolationException(string message, System.Exception exception)
      : base(message, exception)
    {
    }

    public DBUniqueConstraintViolationException()
    {
    }
  }
}
