/*
 * Turns a requested exception Type into a ready InnovatorServerException whose message text comes
 * from an IErrorLookup. The shorter Create overloads only fill in defaults or build a
 * FailedItemDetails, and all of them reach the five-argument Create. That method tests the Type
 * against a fixed list and calls the matching constructor. Some branches format the message with
 * the failed item's type and property list, rendered through the IGetItemProxy, and keep the
 * details and inner exception; the rest use only a message. A Type not in the list raises
 * ArgumentException.
 */
using System;
using System.Xml;
using System.Xml.Serialization;

namespace Aras.Server.Core
{
	/// <summary>
	/// Creates Innovator server exceptions of a requested type with a localized message.
	/// </summary>    
	class ServerExceptionFactory
	{
		#region Constructors
		/// <summary>
		/// Private so the class is never instantiated; every member is static.
		/// </summary>
		private ServerExceptionFactory()
		{
		}
		#endregion

		#region Methodss
		/// <summary>
		/// Passes null for both failedItem and getItem through the four-argument overload. Only
		/// types whose branch never reads failedItem can be requested here;
		/// PropertiesAreNotUniqueException, for one, reads failedItem.Type.
		/// </summary>
		internal static InnovatorServerException Create(IErrorLookup errLookup, Type exceptionType)
		{
			return Create(errLookup, exceptionType, null, null);
		}

		internal static InnovatorServerException Create(IErrorLookup errLookup, Type exceptionType, String typeName, String itemId, PropertyInfo propertyInfo, String propertyValue, XmlElement item, Exception innerException, IGetItemProxy getItem)
		{
			// Wraps the property and its value as the single property detail of the failed item.
			FailedPropertyDetails failedProperty = new FailedPropertyDetails(propertyInfo, propertyValue);
			// Identifies the item by ID: criteria type CriteriaType.ID with itemId as the value,
			// plus the type name and the item's XML element.
			FailedItemDetails failedItem = new FailedItemDetails(typeName, CriteriaType.ID, itemId, failedProperty, item);

			return Create(errLookup, exceptionType, failedItem, innerException, getItem);
		}

		internal static InnovatorServerException Create(IErrorLookup errLookup, Type exceptionType, FailedItemDetails failedItem, IGetItemProxy getItem)
		{
			// Same as the five-argument overload with no inner exception.
			return Create(errLookup, exceptionType, failedItem, null, getItem);
		}

		internal static InnovatorServerException Create(IErrorLookup errLookup, Type exceptionType, FailedItemDetails failedItem, Exception innerException, IGetItemProxy getItem)
		{
			// typeof yields one Type object per type, so ReferenceEquals is an exact-type match. A
			// subclass of a listed exception matches no branch and ends in the ArgumentException.
			if (object.ReferenceEquals(exceptionType, typeof(ActivityIsClonedAlreadyException)))	//	ActivityIsClonedAlreadyException 
			{
				// Branches like this one use the message-only constructor, so any failedItem or
				// innerException passed in is dropped.
				String message = errLookup.Lookup("Aras.Server.Core.ActivityIsClonedAlreadyException");
				return new ActivityIsClonedAlreadyException(message);
			}
			else if (object.ReferenceEquals(exceptionType, typeof(AttributeIdIsMissingException)))	//	AttributeIdIsMissingException 
			{
				String message = errLookup.Lookup("Aras.Server.Core.AttributeIdIsMissingException");
				return new AttributeIdIsMissingException(message);
			}
			else if (object.ReferenceEquals(exceptionType, typeof(NeitherTypeNorTypeIdIsSpecifiedException)))	//	NeitherTypeNorTypeIdIsSpecifiedException 
			{
				String message = errLookup.Lookup("Aras.Server.Core.NeitherTypeNorTypeIdIsSpecifiedException");
				// The detail-taking constructor also sets this type's SOAP fault code. failedItem
				// may be null here because this branch never reads it.
				return new NeitherTypeNorTypeIdIsSpecifiedException(message, failedItem);
			}
			else if (object.ReferenceEquals(exceptionType, typeof(PropertiesAreNotUniqueException)))	//	PropertiesAreNotUniqueException 
			{
				// The item type is the first format argument here, while the format and overflow
				// branches below pass the property list first.
				String message = errLookup.Lookup("Aras.Server.Core.PropertiesAreNotUniqueException", failedItem.Type, failedItem.GetAllPropertiesAsString(getItem));
				// Keeps both the failed item and the inner exception, which the internal
				// constructor forwards with a fixed fault code.
				return new PropertiesAreNotUniqueException(message, failedItem, innerException);
			}
			else if (object.ReferenceEquals(exceptionType, typeof(PropertyValueFormatException)))	//	PropertyValueFormatException 
			{
				String message = errLookup.Lookup("Aras.Server.Core.PropertyValueFormatException", failedItem.GetAllPropertiesAsString(getItem), failedItem.Type);
				return new PropertyValueFormatException(message, failedItem, innerException);
			}
			else if (object.ReferenceEquals(exceptionType, typeof(PropertyValueOverflowException)))	//	PropertyValueOverflowException 
			{
				String message = errLookup.Lookup("Aras.Server.Core.PropertyValueOverflowException", failedItem.GetAllPropertiesAsString(getItem), failedItem.Type);
				return new PropertyValueOverflowException(message, failedItem, innerException);
			}
				//	TagItemIsNotFoundInRequestException 
			else if (object.ReferenceEquals(exceptionType, typeof(TagItemIsNotFoundInRequestException)))	
			{
				String message = errLookup.Lookup("Aras.Server.Core.TagItemIsNotFoundInRequestException");
				return new TagItemIsNotFoundInRequestException(message);
			}
				//	TagItemIsNotFoundInResponseException 
			else if (object.ReferenceEquals(exceptionType, typeof(TagItemIsNotFoundInResponseException)))	
			{
				String message = errLookup.Lookup("Aras.Server.Core.TagItemIsNotFoundInResponseException");
				return new TagItemIsNotFoundInResponseException(message);
			}
				//	PropertyValue4ClassificationIsInvalidException 
			else if (object.ReferenceEquals(exceptionType, typeof(PropertyValue4ClassificationIsInvalidException)))
			{
                // Only the property list is formatted in; the item type is not.
                String message = errLookup.Lookup("Aras.Server.Core.PropertyValue4ClassificationIsInvalidException", failedItem.GetAllPropertiesAsString(getItem));
				return new PropertyValue4ClassificationIsInvalidException(message, failedItem);
			}
				//	PermissionsNoCanAddFoundException 
			else if (object.ReferenceEquals(exceptionType, typeof(PermissionsNoCanAddFoundException)))
			{
				// Formats in only the item type; failedItem must not be null.
				String message = errLookup.Lookup("Aras.Server.Core.PermissionsNoCanAddFoundException", failedItem.Type);
				return new PermissionsNoCanAddFoundException(message, failedItem);
			}
				//	ClassificationCannotBeChangedException 
			else if (object.ReferenceEquals(exceptionType, typeof(ClassificationCannotBeChangedException)))
			{
				String message = errLookup.Lookup("Aras.Server.Core.ClassificationCannotBeChangedException");
				return new ClassificationCannotBeChangedException(message, failedItem);
			}
			else if (object.ReferenceEquals(exceptionType, typeof(InvalidWhereClauseException)))	
			{
				String message = errLookup.Lookup("Aras.Server.Core.InvalidWhereClauseException");
				// Keeps the inner exception but not failedItem, through the public
				// message-and-inner constructor.
				return new InvalidWhereClauseException(message, innerException);
			}
			else if (object.ReferenceEquals(exceptionType, typeof(CryptographicException)))	//	CryptographicException 
			{
				String message = errLookup.Lookup("Aras.Server.Core.CryptographicException");
				return new CryptographicException(message);
			}
			else if (object.ReferenceEquals(exceptionType, typeof(VersionInfoContentException)))	//	VersionInfoContentException 
			{
				String message = errLookup.Lookup("Aras.Server.Core.VersionInfoContentException");
				return new VersionInfoContentException(message);
			}
			else if (object.ReferenceEquals(exceptionType, typeof(InvalidSuperUserIdException)))	//	InvalidSuperUserIdException 
			{
				// The key spells ID in capitals while the class name uses Id, so this key can't be
				// built from the type name.
				String message = errLookup.Lookup("Aras.Server.Core.InvalidSuperUserIDException");
				return new InvalidSuperUserIdException(message);
			}
				//	RevisionValueNotFoundException 
			else if (object.ReferenceEquals(exceptionType, typeof(RevisionValueNotFoundException)))
			{
				String message = errLookup.Lookup("Aras.Server.Core.RevisionValueNotFoundException");
				return new RevisionValueNotFoundException(message);
			}
				//	CurrentStateIsNullException
			else if (object.ReferenceEquals(exceptionType, typeof(CurrentStateIsNullException)))
			{
				string message = errLookup.Lookup("PromoteItem_InternalErrorCurrentStateNull"); //$NON-NLS-1$
				return new CurrentStateIsNullException(message);
			}
				//  ItemTypeNotVersionableException
			else if (object.ReferenceEquals(exceptionType, typeof(ItemTypeNotVersionableException)))
			{
				string message = errLookup.Lookup("Aras.Server.Core.ItemTypeNotVersionableException"); //$NON-NLS-1$
				return new ItemTypeNotVersionableException(message);
			}
			else if (object.ReferenceEquals(exceptionType, typeof(AmbiguousCriteriaException)))	//	AmbiguousCriteriaException 
			{
				String message = errLookup.Lookup("Aras.Server.Core.AmbiguousCriteriaException");
				return new AmbiguousCriteriaException(message);
			}
				//	MissingCriteriaException 
			else if (object.ReferenceEquals(exceptionType, typeof(MissingCriteriaException)))
			{
				String message = errLookup.Lookup("Aras.Server.Core.MissingCriteriaException");
				return new MissingCriteriaException(message);
			}
			else
				throw new ArgumentException("Unknown exception type " + exceptionType.ToString(), "exceptionType");
		}
		#endregion
		}
	}
