/*
 * Declares a serializable InnovatorServerException subtype whose message constructor also sets a
 * fixed SOAP fault code.
 */
using Aras.Server.Core;
using System;
using System.Runtime.Serialization;
using System.Xml;
using System.Xml.Serialization;

namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	[Serializable()]
	public class ServerLocaleCannotBeDetectedException : InnovatorServerException
	{
		#region Constructors
		public ServerLocaleCannotBeDetectedException() : base() { }
		/// <summary>
		/// Unlike most single-message constructors here, this one passes fault code
		/// Server.ServerLocaleCannotBeDetectedException in SOAP-ENV; the inner-exception overload
		/// passes none.
		/// </summary>
		public ServerLocaleCannotBeDetectedException(string faultMessage) : base(new XmlQualifiedName("Server.ServerLocaleCannotBeDetectedException", "SOAP-ENV"), faultMessage) { }
		// This constructor is needed for serialization.
		protected ServerLocaleCannotBeDetectedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public ServerLocaleCannotBeDetectedException(string message, Exception innerException) 
			:   base(message, innerException) {}
		#endregion
	}
}
