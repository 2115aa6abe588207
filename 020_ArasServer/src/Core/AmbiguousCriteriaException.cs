/*
 * Declares an InnovatorServerException subtype with no state of its own. ServerExceptionFactory
 * builds it from the lookup text for its full type name and drops any failed item or inner
 * exception it was given.
 */
using System;

namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	public class AmbiguousCriteriaException : InnovatorServerException
	{
		#region Constructors
		public AmbiguousCriteriaException() : base() { }
		public AmbiguousCriteriaException(string faultMessage) : base(faultMessage) { }
		// This constructor is needed for serialization.
		protected AmbiguousCriteriaException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:	base(info, context) { }
		public AmbiguousCriteriaException(string message, Exception innerException) 
			:	base(message, innerException) {}
		#endregion
	}
}
