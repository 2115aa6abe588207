/*
 * Declares a serializable InnovatorServerException subtype that ServerExceptionFactory builds
 * through the internal constructor. Its message is formatted from the failed item's property list
 * followed by the item type, and the failed item and inner exception are kept.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using Aras.Server.Core;

namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	[Serializable()]
	public class PropertyValueOverflowException : InnovatorServerException
	{
		/// <summary>
		/// The fault code is Server.PropertyValueOverflowException in SOAP-ENV; the public
		/// constructors set none.
		/// </summary>
		internal PropertyValueOverflowException(String faultString, FailedItemDetails failedItem, Exception innerException)
			: base(new XmlQualifiedName("Server.PropertyValueOverflowException", "SOAP-ENV"), faultString, failedItem, innerException) { }

		#region Constructors
		public PropertyValueOverflowException() : base() { }
		// This constructor is needed for serialization.
		protected PropertyValueOverflowException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public PropertyValueOverflowException(string message, Exception innerException) : base(message, innerException) { }
		public PropertyValueOverflowException(string message) : base(message) {}
		#endregion
	}
}
