/*
 * Declares a stateless InnovatorServerException subtype. ServerExceptionFactory builds it with
 * text from the key PromoteItem_InternalErrorCurrentStateNull rather than a key named after the
 * class, so the key can't be derived from the type.
 */
using System;

namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	public class CurrentStateIsNullException : InnovatorServerException
	{
		#region Constructors
		public CurrentStateIsNullException() : base() { }
		public CurrentStateIsNullException(string faultMessage) : base(faultMessage) { }
		// This constructor is needed for serialization.
		protected CurrentStateIsNullException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public CurrentStateIsNullException(string message, Exception innerException) 
			:   base(message, innerException) {}
		#endregion
	}
}
