/*
 * Declares a serializable InnovatorServerException subtype. Its internal constructor attaches the
 * failed item and a causing exception under a fixed SOAP fault code; the public constructors carry
 * only a message, an inner exception or serialized data.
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
	public class PatternMismatchException : InnovatorServerException
	{
		/// <summary>
		/// The fault code is Server.PatternMismatchException in SOAP-ENV. failedItem must be the
		/// concrete FailedItemDetails, not just an IExceptionDetail.
		/// </summary>
		internal PatternMismatchException(String faultString, FailedItemDetails failedItem, Exception innerException)
			: base(new XmlQualifiedName("Server.PatternMismatchException", "SOAP-ENV"), faultString, failedItem, innerException) { }

		#region Constructors
		public PatternMismatchException() : base() { }
		// This constructor is needed for serialization.
		protected PatternMismatchException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public PatternMismatchException(string message, Exception innerException) : base(message, innerException) { }
		public PatternMismatchException(string message) : base(message) {}
		#endregion
	}
}
