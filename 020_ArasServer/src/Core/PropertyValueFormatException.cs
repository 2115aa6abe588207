/*
 * Declares a serializable InnovatorServerException subtype. ServerExceptionFactory builds it
 * through the internal constructor with a message formatted from the property list and then the
 * item type, keeping the failed item and inner exception.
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
	public class PropertyValueFormatException : InnovatorServerException
	{
		/// <summary>
		/// Sets fault code Server.PropertyValueFormatException in SOAP-ENV; innerException may be
		/// null when the factory got none.
		/// </summary>
		internal PropertyValueFormatException(String faultString, FailedItemDetails failedItem, Exception innerException)
			: base(new XmlQualifiedName("Server.PropertyValueFormatException", "SOAP-ENV"), faultString, failedItem, innerException) { }

		#region Constructors
		public PropertyValueFormatException() : base() { }
		// This constructor is needed for serialization.
		protected PropertyValueFormatException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public PropertyValueFormatException(string message, Exception innerException) : base(message, innerException) {}
		public PropertyValueFormatException(string message) : base(message) {}
		#endregion
	}
}
