/*
 * Defines the licensing fault exceptions, each derived from InnovatorServerException, together
 * with FailedLicenseDetails, which writes the license involved into the fault XML. The usual path
 * is an internal static Create. It looks up the message text with the declaring type's full name
 * as the key, sometimes adding a feature name, and then calls a constructor that sets a qualified
 * fault code "Server.<class name>" in the "SOAP-ENV" namespace. Some classes also attach an
 * IExceptionDetail. The parameterless, serialization and message-with-inner constructors pass
 * straight to the base class and set no fault code.
 */
using System.Reflection;
using System.Xml;
using System.Xml.XPath;
using Aras.Server.Core;
using Aras.Server.Licensing;
using Microsoft.VisualBasic;

#pragma warning disable 1591

namespace Aras.Server.Licensing
{
  /// <summary>
  /// Create passes the feature name to the lookup, and the message constructor adds the fault code
  /// but no detail.
  /// </summary>
  [System.Serializable]
  public class FeatureHasNoLicensesException : InnovatorServerException
  {
    /// <summary>
    /// GetCurrentMethod().DeclaringType.FullName gives
    /// "Aras.Server.Licensing.FeatureHasNoLicensesException", which is the lookup key, so renaming
    /// or moving the class changes the key.
    /// </summary>
    internal static FeatureHasNoLicensesException Create(IErrorLookup errLookup, string featureName)
    {
      string message = errLookup.Lookup(MethodBase.GetCurrentMethod().DeclaringType.FullName, featureName);
      return new FeatureHasNoLicensesException(message);
    }

    /// <summary>
    /// Sets nothing here; any message or fault data comes from the base class defaults.
    /// </summary>
    public FeatureHasNoLicensesException() {}

    public FeatureHasNoLicensesException(string faultMessage)
      : base(new XmlQualifiedName("Server.FeatureHasNoLicensesException", "SOAP-ENV"), faultMessage) { }

    protected FeatureHasNoLicensesException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context) { }

    /// <summary>
    /// Goes to the base message constructor, so no SOAP fault code is attached.
    /// </summary>
    public FeatureHasNoLicensesException(string message, System.Exception innerException)
      : base(message, innerException) { }
  }

  /// <summary>
  /// Only Create and the protected constructor attach the failed-item detail. The public string
  /// constructor sets the fault code without any detail.
  /// </summary>
  [System.Serializable]
  public class FeatureLicenseDecryptException : InnovatorServerException
  {
    public FeatureLicenseDecryptException() {}

    internal static FeatureLicenseDecryptException Create(IErrorLookup errLookup, IExceptionDetail failedItem)
    {
      // The key is just the type name; no extra argument is passed to the lookup.
      string message = errLookup.Lookup(MethodBase.GetCurrentMethod().DeclaringType.FullName);
      return new FeatureLicenseDecryptException(message, failedItem);
    }

    protected FeatureLicenseDecryptException(string faultMessage, IExceptionDetail failedItem)
      : base(new XmlQualifiedName("Server.FeatureLicenseDecryptException", "SOAP-ENV"), faultMessage, failedItem){}

    public FeatureLicenseDecryptException(string faultString)
      : base(new XmlQualifiedName("Server.FeatureLicenseDecryptException", "SOAP-ENV"), faultString) {}

    protected FeatureLicenseDecryptException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context) { }

    public FeatureLicenseDecryptException(string message, System.Exception innerException)
      : base(message, innerException) { }
  }

  /// <summary>
  /// Follows the same pattern as FeatureLicenseDecryptException: a detail only through Create, a
  /// fault code through either fault constructor.
  /// </summary>
  [System.Serializable]
  public class FeatureLicenseIsNotUniqueException : InnovatorServerException
  {
    internal static FeatureLicenseIsNotUniqueException Create(IErrorLookup errLookup, IExceptionDetail failedItem)
    {
      string message = errLookup.Lookup(MethodBase.GetCurrentMethod().DeclaringType.FullName);
      return new FeatureLicenseIsNotUniqueException(message, failedItem);
    }

    protected FeatureLicenseIsNotUniqueException(string faultMessage, IExceptionDetail failedItem)
      : base(new XmlQualifiedName("Server.FeatureLicenseIsNotUniqueException", "SOAP-ENV"), faultMessage, failedItem) { }

    public FeatureLicenseIsNotUniqueException() {}

    public FeatureLicenseIsNotUniqueException(string faultMessage)
      : base(new XmlQualifiedName("Server.FeatureLicenseIsNotUniqueException", "SOAP-ENV"), faultMessage) {}

    protected FeatureLicenseIsNotUniqueException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context) { }

    public FeatureLicenseIsNotUniqueException(string message, System.Exception innerException)
      : base(message, innerException) { }
  }

  /// <summary>
  /// Unlike its siblings, its public string constructor calls base(message) and sets no fault code.
  /// Only Create, through the protected constructor, adds both the fault code and the detail.
  /// </summary>
  [System.Serializable]
  public class FeatureLicenseValidationException : InnovatorServerException
  {
    internal static FeatureLicenseValidationException Create(IErrorLookup errLookup, IExceptionDetail failedItem)
    {
        string message = errLookup.Lookup(MethodBase.GetCurrentMethod().DeclaringType.FullName);
        return new FeatureLicenseValidationException(message, failedItem);
    }

    public FeatureLicenseValidationException() {}

    public FeatureLicenseValidationException(string message)
      : base(message) { }

    protected FeatureLicenseValidationException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context) { }

    public FeatureLicenseValidationException(string message, System.Exception innerException)
      : base(message, innerException) { }

    protected FeatureLicenseValidationException(string faultMessage, IExceptionDetail failedLicenseDetails)
      : base(new XmlQualifiedName("Server.FeatureLicenseValidationException", "SOAP-ENV"), faultMessage, failedLicenseDetails) { }
  }
  
  /// <summary>
  /// Create attaches the failed detail. The public string constructor sets the fault code alone.
  /// </summary>
  [System.Serializable]
  public class FeatureLicenseVerificationException : InnovatorServerException
  {
    internal static FeatureLicenseVerificationException Create(IErrorLookup errLookup, IExceptionDetail failedItem)
    {
        string message = errLookup.Lookup(MethodBase.GetCurrentMethod().DeclaringType.FullName);
        return new FeatureLicenseVerificationException(message, failedItem);
    }

    protected FeatureLicenseVerificationException(string faultMessage, IExceptionDetail failedDetail)
      : base(new XmlQualifiedName("Server.FeatureLicenseVerificationException", "SOAP-ENV"), faultMessage, failedDetail) {}

    public FeatureLicenseVerificationException() {}

    public FeatureLicenseVerificationException(string faultMessage)
      : base(new XmlQualifiedName("Server.FeatureLicenseVerificationException", "SOAP-ENV"), faultMessage) {}

    protected FeatureLicenseVerificationException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context) { }

    public FeatureLicenseVerificationException(string message, System.Exception innerException)
      : base(message, innerException) { }
  }

  /// <summary>
  /// Create takes a feature name for the lookup and attaches no detail object.
  /// </summary>
  [System.Serializable]
  public class FeatureNotFoundException : InnovatorServerException
  {
    internal static FeatureNotFoundException Create(IErrorLookup errLookup, string featureName)
    {
      string message = errLookup.Lookup(MethodBase.GetCurrentMethod().DeclaringType.FullName, featureName);
      return new FeatureNotFoundException(message);
    }
    public FeatureNotFoundException() { }

    public FeatureNotFoundException(string faultMessage)
      : base(new XmlQualifiedName("Server.FeatureNotFoundException", "SOAP-ENV"), faultMessage) { }

    protected FeatureNotFoundException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context) { }

    public FeatureNotFoundException(string message, System.Exception innerException)
      : base(message, innerException) { }
  }

  /// <summary>
  /// Create takes only the lookup, so the message has no feature or detail context.
  /// </summary>
  [System.Serializable]
  public class FeatureTreeDecryptException : InnovatorServerException
  {
    internal static FeatureTreeDecryptException Create(IErrorLookup errLookup)
    {
        string message = errLookup.Lookup(MethodBase.GetCurrentMethod().DeclaringType.FullName);
        return new FeatureTreeDecryptException(message);
    }

    public FeatureTreeDecryptException() { }

    public FeatureTreeDecryptException(string faultMessage)
      : base(new XmlQualifiedName("Server.FeatureTreeDecryptException", "SOAP-ENV"), faultMessage) { }

    protected FeatureTreeDecryptException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context) { }

    public FeatureTreeDecryptException(string message, System.Exception innerException)
      : base(message, innerException) { }
  }
  
  /// <summary>
  /// Create attaches the failed item. The public string constructor gives the fault code without
  /// detail.
  /// </summary>
  [System.Serializable]
  public class LicenseWasNotConsumedException : InnovatorServerException
  {
    internal static LicenseWasNotConsumedException Create(IErrorLookup errLookup, IExceptionDetail failedItem)
    {
      string message = errLookup.Lookup(MethodBase.GetCurrentMethod().DeclaringType.FullName);
      return new LicenseWasNotConsumedException(message, failedItem);
    }

    protected LicenseWasNotConsumedException(string faultMessage, IExceptionDetail failedItem)
      : base(new XmlQualifiedName("Server.LicenseWasNotConsumedException", "SOAP-ENV"), faultMessage, failedItem) { }
 
    public LicenseWasNotConsumedException() { }

    public LicenseWasNotConsumedException(string faultMessage)
      : base(new XmlQualifiedName("Server.LicenseWasNotConsumedException", "SOAP-ENV"), faultMessage) { }

    protected LicenseWasNotConsumedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context) { }

    public LicenseWasNotConsumedException(string message, System.Exception innerException)
      : base(message, innerException) { }
  }
}

namespace Aras.Server.Core
{
  /// <summary>
  /// Holds a license together with either a restriction or a property name. Each constructor sets
  /// one of the two and leaves the other null, and ToXmlElement uses whichever one is set.
  /// </summary>
  internal class FailedLicenseDetails : IExceptionDetail
  {
    readonly IFeatureLicense _license;
    readonly IRestriction _restriction;
    readonly string _propertyName;

    /// <summary>
    /// Here _propertyName stays null, so only the restriction is written.
    /// </summary>
    internal FailedLicenseDetails(IFeatureLicense license, IRestriction resriction)
    {
      _license = license;
      _restriction = resriction;
    }

    /// <summary>
    /// Here _restriction stays null, so the property name is written.
    /// </summary>
    internal FailedLicenseDetails(IFeatureLicense license, string propName)
    {
      _license = license;
      _propertyName = propName;
    }

    /// <summary>
    /// Settable by callers, but nothing in this class reads it.
    /// </summary>
    public string GetNameOfDetail { get; set; }

    /// <summary>
    /// faultDom must be an XmlDocument, or the cast throws InvalidCastException. The element is
    /// created in the fault namespace but not appended, so the caller must insert it. A
    /// restriction, when present, takes the place of the property name; if both are null, only the
    /// license id is written.
    /// </summary>
    public IXPathNavigable ToXmlElement(IXPathNavigable faultDom)
    {
      XmlElement element = ((XmlDocument)faultDom).CreateElement("af", "FeatureLicense", "http://www.aras.com/InnovatorFault");
      element.SetAttribute("af:license", _license.Id);

      if (_restriction != null)
      {
        // The restriction's ToString text goes under the attribute name "af:resriction" exactly as
        // spelled, and readers must use the same name.
        element.SetAttribute("af:resriction", _restriction.ToString());
      }
      else if (_propertyName != null)
      {
        element.SetAttribute("af:property", _propertyName);
      }

      return element;
    }
  }
}

#pragma warning restore 1591
