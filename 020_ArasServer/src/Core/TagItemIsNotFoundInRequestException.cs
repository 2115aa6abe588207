/*
 * Declares a serializable InnovatorServerException subtype. ServerExceptionFactory builds it
 * through the message constructor, which fixes the SOAP fault code, so factory-made instances
 * carry no failed item or inner exception.
 */
using System;
namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	[Serializable()]
	public class TagItemIsNotFoundInRequestException : InnovatorServerException
	{
		/// <summary>
		/// The fault code is Server.TagItemIsNotFoundInRequestException in SOAP-ENV.
		/// </summary>
		public TagItemIsNotFoundInRequestException(String faultMessage)
			: base(new System.Xml.XmlQualifiedName("Server.TagItemIsNotFoundInRequestException", "SOAP-ENV"), faultMessage) { }

		#region Constructors
		public TagItemIsNotFoundInRequestException() : base() { }
		// This constructor is needed for serialization.
		protected TagItemIsNotFoundInRequestException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:	base(info, context) { }
		public TagItemIsNotFoundInRequestException(string message, Exception innerException)
			:	base(message, innerException) { }
		#endregion
	}
}
