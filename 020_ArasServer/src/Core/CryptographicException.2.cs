/*
 * Declares a stateless InnovatorServerException subtype that ServerExceptionFactory builds from a
 * looked-up message. Inside Aras.Server.Core this class wins name lookup over
 * System.Security.Cryptography.CryptographicException, so code here must qualify the framework
 * type to catch it.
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
	public class CryptographicException : InnovatorServerException
	{
		#region Constructors
		public CryptographicException() : base() { }
		public CryptographicException(string faultMessage) : base(faultMessage) { }
		// This constructor is needed for serialization.
		protected CryptographicException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) 
			:   base(info, context) { }
		public CryptographicException(string message, Exception innerException) 
			:   base(message, innerException) { }
		#endregion
	}
}
