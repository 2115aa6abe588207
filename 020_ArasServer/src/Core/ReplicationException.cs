/*
 * Declares a serializable InnovatorServerException subtype that carries a fixed fault code when
 * built from a message or from an IOM Item; for an Item, its error string becomes the message.
 */
using System;
using Aras.IOM;
using System.Xml;
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
	/// <summary>
	/// The ReplicationException class.
	/// </summary>    
	[Serializable()]
	public class ReplicationException : InnovatorServerException
	{
		public ReplicationException(string faultMessage) : base(ReplicationException.FaultCodeValue, faultMessage) { }

		internal ReplicationException(Item item): base(ReplicationException.FaultCodeValue, item.getErrorString()) { }

		/// <summary>
		/// Builds a new XmlQualifiedName, Aras.Server.Replication.ReplicationException in SOAP-ENV,
		/// on each read. The parameterless and inner-exception constructors don't use it.
		/// </summary>
		internal static XmlQualifiedName FaultCodeValue
		{
			get { return new XmlQualifiedName("Aras.Server.Replication.ReplicationException", "SOAP-ENV"); }
		}

		#region Constructors
		public ReplicationException() : base() { }
		// This constructor is needed for serialization.
		protected ReplicationException(SerializationInfo info, StreamingContext context) : base(info, context) { }
		public ReplicationException(string message, Exception innerException) : base(message, innerException) { }
		#endregion
	}
}
