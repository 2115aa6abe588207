/*
 * Declares a serializable InnovatorServerException subtype. ServerExceptionFactory builds it
 * through the internal constructor with a message formatted from the failed item's type, so the
 * item details are passed to the base too.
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
	public class PermissionsNoCanAddFoundException : InnovatorServerException
	{
		/// <summary>
		/// The fault code is Server.PermissionsNoCanAddFoundException in SOAP-ENV. This constructor
		/// takes any IExceptionDetail, with no inner exception.
		/// </summary>
		internal PermissionsNoCanAddFoundException(String faultString, IExceptionDetail failedItem)
			: base(new XmlQualifiedName("Server.PermissionsNoCanAddFoundException", "SOAP-ENV"), faultString, failedItem) { }

		#region Constructors
		public PermissionsNoCanAddFoundException() : base() { }
		// This constructor is needed for serialization.
		protected PermissionsNoCanAddFoundException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public PermissionsNoCanAddFoundException(string message, Exception innerException) : base(message, innerException) { }
		public PermissionsNoCanAddFoundException(string message) : base(message) {}
		#endregion
	}
}
