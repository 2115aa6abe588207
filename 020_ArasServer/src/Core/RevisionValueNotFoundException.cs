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
	public class RevisionValueNotFoundException : InnovatorServerException
	{
		/// <summary>
		/// Sets a fixed fault code, and the factory calls this constructor.
		/// </summary>
		public RevisionValueNotFoundException(String faultMessage)
			: base(new XmlQualifiedName("Server.RevisionValueNotFoundException", "SOAP-ENV"), faultMessage) { }

		#region Constructors
		/// <summary>
		/// The parameterless and inner-exception constructors leave FaultCode null.
		/// </summary>
		public RevisionValueNotFoundException() : base() { }
		// This constructor is needed for serialization.
		protected RevisionValueNotFoundException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public RevisionValueNotFoundException(string message, Exception innerException) : base(message, innerException) { }
		#endregion
	}
}
