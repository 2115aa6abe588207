/*
 * Exception for an item type that cannot be resolved by id or by name. The fault-coded constructor
 * is private, so Create is the only way to get this fault code.
 */
using System;
using System.Xml;
using System.Runtime.Serialization;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
  [Serializable()]
  public sealed class ItemTypeNotFoundException : InnovatorServerException
  {

    private ItemTypeNotFoundException(string faultString, IExceptionDetail itemDetails) :
      base(new System.Xml.XmlQualifiedName("Server.ItemTypeNotFoundException", "SOAP-ENV"), faultString, itemDetails) { }

    /// <summary>
    /// The criteria type selects the message key. Any type other than Id or Name throws
    /// ArgumentOutOfRangeException before any lookup happens.
    /// </summary>
    internal static ItemTypeNotFoundException Create(ErrorLookup errLookup, CriteriaType criteriaType, string criteriaValue, XmlElement contextItem)
    {
      string whichText = null;
      if (criteriaType == CriteriaType.Id)
      {
        whichText = "Aras.Server.Core.ItemTypeNotFoundException.IdAsCriteria";
      }
      else if (criteriaType == CriteriaType.Name)
      {
        whichText = "Aras.Server.Core.ItemTypeNotFoundException.NameAsCriteria";
      }
      else {
        throw new ArgumentOutOfRangeException("criteriaType");
      }
      string faultString = null;
      // A name lookup for "UserMessage" gets fixed English text instead of a localized message.
      // For example, criteria Name with value "UserMessage" never calls errLookup.
      if (criteriaType == CriteriaType.Name && Operators.CompareString(criteriaValue, "UserMessage", false) == 0)
      {
        faultString = "Failed to get the UserMessage ItemType.";
      }
      else {
        faultString = errLookup.Lookup(whichText, criteriaValue);
      }
      FailedItemDetails itemDetails = null;
      // With no context item, the exception carries no fault detail. Otherwise the detail is built
      // from the element's type and id attributes.
      if (contextItem != null)
      {
        itemDetails = new FailedItemDetails(contextItem);
      }
      return new ItemTypeNotFoundException(faultString, itemDetails);
    }

    public ItemTypeNotFoundException()
    {
    }

    private ItemTypeNotFoundException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public ItemTypeNotFoundException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }

    public ItemTypeNotFoundException(string message)
      : base(message)
    {
    }
  }
}
