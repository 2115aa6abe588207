/*
 * Declares a serializable InnovatorServerException subtype. ServerExceptionFactory builds it
 * through the internal constructor with a message formatted from the failed item's property list,
 * plus the item itself and no inner exception.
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
	public class PropertyValue4ClassificationIsInvalidException : InnovatorServerException
	{
		/// <summary>
		/// The fault code's local name, Server.PropertyValue4ClassificationIsInvalid, lacks the
		/// Exception suffix most other codes here carry, so clients must match it exactly as
		/// written.
		/// </summary>
		internal PropertyValue4ClassificationIsInvalidException(String faultString, IExceptionDetail failedItem)
			: base(new XmlQualifiedName("Server.PropertyValue4ClassificationIsInvalid", "SOAP-ENV"), faultString, failedItem) { }

		#region Constructors
		public PropertyValue4ClassificationIsInvalidException() : base() { }
		// This constructor is needed for serialization.
		protected PropertyValue4ClassificationIsInvalidException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public PropertyValue4ClassificationIsInvalidException(string message, Exception innerException) : base(message, innerException) { }
		public PropertyValue4ClassificationIsInvalidException(string message) : base(message) {}
		#endregion
	}
}
