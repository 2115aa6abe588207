/*
 * Declares an InnovatorServerException subtype whose internal constructor sets a fixed SOAP fault
 * code and attaches the failed item's details; ServerExceptionFactory uses that constructor.
 */
using System;

namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	public class ClassificationCannotBeChangedException : InnovatorServerException
	{
		/// <summary>
		/// The fault code is Server.ClassificationCannotBeChangedException in the SOAP-ENV
		/// namespace. The public constructors below pass the base no code or detail.
		/// </summary>
		internal ClassificationCannotBeChangedException(String faultString, IExceptionDetail failedItem)
			: base(new System.Xml.XmlQualifiedName("Server.ClassificationCannotBeChangedException", "SOAP-ENV"), faultString, failedItem) { }

		#region Constructors
		public ClassificationCannotBeChangedException() : base() { }
		public ClassificationCannotBeChangedException(string faultMessage) : base(faultMessage) { }
		// This constructor is needed for serialization.
		protected ClassificationCannotBeChangedException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:	base(info, context) { }
		public ClassificationCannotBeChangedException(string message, Exception innerException) 
			:	base(message, innerException) {}
		#endregion
	}
}
