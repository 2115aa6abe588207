/*
 * Declares a serializable InnovatorServerException subtype whose message constructor fixes the
 * SOAP fault code. It is a separate type from TagItemIsNotFoundInRequestException, which is the
 * one ServerExceptionFactory builds.
 */
using System;
namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	[Serializable()]
	public class TagIsNotFoundInRequestException : InnovatorServerException
	{
		/// <summary>
		/// The fault code is Server.TagIsNotFoundInRequestException in SOAP-ENV.
		/// </summary>
		public TagIsNotFoundInRequestException(String faultMessage)
			: base(new System.Xml.XmlQualifiedName("Server.TagIsNotFoundInRequestException", "SOAP-ENV"), faultMessage) { }

		#region Constructors
		public TagIsNotFoundInRequestException() : base() { }
		// This constructor is needed for serialization.
		protected TagIsNotFoundInRequestException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:	base(info, context) { }
		/// <summary>
		/// Passes no fault code to the base.
		/// </summary>
		public TagIsNotFoundInRequestException(string message, Exception innerException)
			:	base(message, innerException) { }
		#endregion
	}
}
