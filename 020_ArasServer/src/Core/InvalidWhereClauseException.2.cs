/*
 * Declares a stateless InnovatorServerException subtype. ServerExceptionFactory builds it through
 * the message-and-inner-exception constructor, so a causing exception handed to the factory stays
 * attached while failed-item details are not kept.
 */
using System;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using Aras.Server.Core;

namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	public class InvalidWhereClauseException : InnovatorServerException
	{
		#region Constructors
		public InvalidWhereClauseException() : base() { }
		public InvalidWhereClauseException(string faultMessage) : base(faultMessage) { }
		// This constructor is needed for serialization.
		protected InvalidWhereClauseException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		/// <summary>
		/// This is the overload the factory calls; innerException may be null.
		/// </summary>
		public InvalidWhereClauseException(string message, Exception innerException) 
			:   base(message, innerException) { }
		#endregion
	}
}
