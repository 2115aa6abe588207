/*
 * Defines an InnovatorServerException subtype with the four usual exception constructors.
 * ServerExceptionFactory creates it with just a message read from the error lookup under its full
 * type name.
 */
using System;

namespace Aras.Server.Core
{
	/// <summary>
	/// Inner exception
	/// </summary>
	public class ActivityIsClonedAlreadyException : InnovatorServerException
	{
		#region Constructors
		public ActivityIsClonedAlreadyException() : base() { }
		public ActivityIsClonedAlreadyException(string faultMessage) : base(faultMessage) { }
		// This constructor is needed for serialization.
		protected ActivityIsClonedAlreadyException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		/// <summary>
		/// Passes the message and a causing exception straight to the base constructor.
		/// </summary>
		public ActivityIsClonedAlreadyException(string message, Exception innerException) 
			:   base(message, innerException) {}
		#endregion
	}
}
