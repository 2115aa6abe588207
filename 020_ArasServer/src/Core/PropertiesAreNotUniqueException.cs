/*
 * Declares a serializable InnovatorServerException subtype. ServerExceptionFactory creates it
 * through the internal constructor, passing a message built from the item type and its property
 * list, the failed item and any inner exception.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;
namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	[Serializable()]
	public class PropertiesAreNotUniqueException : InnovatorServerException
	{
		/// <summary>
		/// Sets fault code Server.PropertiesAreNotUniqueException in SOAP-ENV; the public
		/// constructors pass the base no code or item detail.
		/// </summary>
		internal PropertiesAreNotUniqueException(String faultString, FailedItemDetails failedItem, Exception innerException)
			: base(new XmlQualifiedName("Server.PropertiesAreNotUniqueException", "SOAP-ENV"), faultString, failedItem, innerException) { }

		#region Constructors
		public PropertiesAreNotUniqueException() : base() { }
		// This constructor is needed for serialization.
		protected PropertiesAreNotUniqueException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public PropertiesAreNotUniqueException(string message, Exception innerException) : base(message, innerException) {}
		public PropertiesAreNotUniqueException(string message) : base(message) {}
		#endregion
	}
}
