/*
 * Exception for user failures. It has the standard constructors, including a protected one that
 * restores the message and inner exception from serialization info.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace Aras.Server.FileExchange.DorteRo
{
	[Serializable]
	public class TruCoreUserException : Exception
	{
		public TruCoreUserException()
		{ }

		public TruCoreUserException(string message) : base(message)
		{ }

		public TruCoreUserException(string message, Exception innerException) : base(message, innerException)
		{ 
		}

		protected TruCoreUserException(SerializationInfo info, StreamingContext context) : base(info, context)
		{ }
	}
}
