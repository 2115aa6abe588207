/*
 * Declares a serializable InnovatorServerException subtype. ServerExceptionFactory creates it from
 * the text under its full type name via the message constructor, which also sets the SOAP fault
 * code.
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
	public class VersionInfoContentException : InnovatorServerException
	{
		/// <summary>
		/// The fault code is Server.VersionInfoContentException in SOAP-ENV; the other constructors
		/// pass none.
		/// </summary>
		public VersionInfoContentException(String faultMessage)
			: base(new XmlQualifiedName("Server.VersionInfoContentException", "SOAP-ENV"), faultMessage) { }

		#region Constructors
		public VersionInfoContentException() : base() { }
		// This constructor is needed for serialization.
		protected VersionInfoContentException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public VersionInfoContentException(string message, Exception innerException): base(message, innerException) { }
		#endregion
	}
}
