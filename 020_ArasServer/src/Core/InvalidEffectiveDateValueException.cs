/*
 * Exception for an effective date that is too early for an item. The fault-coded constructor is
 * private, so code that needs the fault code and item detail goes through Create, which localizes
 * the message and formats the date.
 */
using System;
using System.Xml;
using System.Runtime.Serialization;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
  [Serializable()]
  public sealed class InvalidEffectiveDateValueException : InnovatorServerException
  {

    /// <summary>
    /// The two rules an effective date can break. Each one maps to its own message key in Create.
    /// </summary>
    internal enum FailureReason
    {
      LessThanReleaseDate,
      LessThanToday,
    }

    private InvalidEffectiveDateValueException(string faultString, IExceptionDetail itemDetails)
      : base(new System.Xml.XmlQualifiedName("Server.InvalidEffectiveDateValueException", "SOAP-ENV"), faultString, itemDetails)
    {
    }

    /// <summary>
    /// Picks the message key from the reason; any other enum value throws
    /// ArgumentOutOfRangeException before any lookup. The message receives the failed item's type
    /// name and the date converted to a local string. The conversion uses the current session's
    /// time zone, read through the cache.
    /// </summary>
    internal static InvalidEffectiveDateValueException Create(IErrorLookup errLookup, ICache cache, FailureReason reason,
      DateTime effectiveDateValue, FailedItemDetails failedItem)
    {
      string whichText = null;
      if (reason == FailureReason.LessThanReleaseDate)
      {
        whichText = "Aras.Server.Core.InvalidEffectiveDateValueException.LessThanReleaseDate";
      }
      else if (FailureReason.LessThanToday == reason)
      {
        whichText = "Aras.Server.Core.InvalidEffectiveDateValueException.LessThanToday";
      }
      else {
        throw new ArgumentOutOfRangeException("reason");
      }
      string faultString = errLookup.Lookup(whichText, failedItem.Type,
        Aras.I18NUtils.DateTimeConverter.ToLocalString(I18nSessionContext.Current.GetTimeZone(cache), effectiveDateValue));
      return new InvalidEffectiveDateValueException(faultString, failedItem);
    }

    public InvalidEffectiveDateValueException()
    {
    }

    /// <summary>
    /// Private because the class is sealed; serialization can still reach it.
    /// </summary>
    private InvalidEffectiveDateValueException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public InvalidEffectiveDateValueException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }

    public InvalidEffectiveDateValueException(string message)
      : base(message)
    {
    }
  }
}
