/*
 * Declares a serializable InnovatorServerException subtype that ServerExceptionFactory creates
 * through the message constructor. That constructor pins the SOAP fault code, while the
 * inner-exception overload leaves it to the base.
 */
using System;
namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	[Serializable()]
	public class TagItemIsNotFoundInResponseException : InnovatorServerException
	{
		/// <summary>
		/// The fault code is Server.TagItemIsNotFoundInResponseException in SOAP-ENV.
		/// </summary>
		public TagItemIsNotFoundInResponseException(String faultMessage)
			: base(new System.Xml.XmlQualifiedName("Server.TagItemIsNotFoundInResponseException", "SOAP-ENV"), faultMessage) { }

		#region Constructors
		public TagItemIsNotFoundInResponseException() : base() { }
		// This constructor is needed for serialization.
		protected TagItemIsNotFoundInResponseException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:	base(info, context) { }
		public TagItemIsNotFoundInResponseException(string message, Exception innerException) 
			:	base(message, innerException) { }
		#endregion
	}
}
