/*
 * Declares an InnovatorServerException subtype that can carry detail about the request item
 * besides its message; ServerExceptionFactory builds it through the detail-taking constructor.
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
	public class NeitherTypeNorTypeIdIsSpecifiedException : InnovatorServerException
	{
		#region Constructors
		public NeitherTypeNorTypeIdIsSpecifiedException() : base() { }
		public NeitherTypeNorTypeIdIsSpecifiedException(string faultMessage) : base(faultMessage) { }
		/// <summary>
		/// Sets fault code Server.NeitherTypeNorTypeIdIsSpecifiedException in the SOAP-ENV
		/// namespace and passes closestMatchInfo to the base; the other constructors pass neither.
		/// </summary>
		public NeitherTypeNorTypeIdIsSpecifiedException(string faultMessage, IExceptionDetail closestMatchInfo) : base(new XmlQualifiedName("Server.NeitherTypeNorTypeIdIsSpecifiedException", "SOAP-ENV"), faultMessage, closestMatchInfo) { }
		// This constructor is needed for serialization.
		protected NeitherTypeNorTypeIdIsSpecifiedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:	base(info, context) { }
		public NeitherTypeNorTypeIdIsSpecifiedException(string message, Exception innerException) 
			:	base(message, innerException) {}
		#endregion
	}
}
