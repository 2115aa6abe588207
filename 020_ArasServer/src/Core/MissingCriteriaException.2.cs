/*
 * Declares a stateless InnovatorServerException subtype. ServerExceptionFactory builds it from the
 * text under its full type name with the single-message constructor, so no failed item or inner
 * exception is attached that way.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	public class MissingCriteriaException : InnovatorServerException
	{
		#region Constructors
		public MissingCriteriaException() : base() { }
		public MissingCriteriaException(string faultMessage) : base(faultMessage) { }
		// This constructor is needed for serialization.
		protected MissingCriteriaException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public MissingCriteriaException(string message, Exception innerException) 
			:   base(message, innerException) 
		{
		}
		#endregion
	}
}
