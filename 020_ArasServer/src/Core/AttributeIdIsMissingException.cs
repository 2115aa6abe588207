/*
 * Declares a stateless InnovatorServerException subtype. ServerExceptionFactory gives it only the
 * message stored under its full type name, so failed-item details passed to the factory are not
 * kept.
 */
using System;
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	public class AttributeIdIsMissingException : InnovatorServerException
	{
		#region Constructors
		public AttributeIdIsMissingException() : base() { }
		public AttributeIdIsMissingException(string faultMessage) : base(faultMessage) { }
		// This constructor is needed for serialization.
		protected AttributeIdIsMissingException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		/// <summary>
		/// The factory doesn't use this overload; it is for callers that have a causing exception
		/// to attach.
		/// </summary>
		public AttributeIdIsMissingException(string message, Exception innerException) 
			:   base(message, innerException) { }
		#endregion
	}
}
