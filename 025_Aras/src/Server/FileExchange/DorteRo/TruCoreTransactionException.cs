/*
 * Exception for transaction failures. It offers empty, message and inner-exception constructors,
 * plus the protected deserializing constructor that the Serializable attribute relies on.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace Aras.Server.FileExchange.DorteRo
{
	[Serializable()]
	public class TruCoreTransactionException : Exception
	{
		public TruCoreTransactionException()
		{ }

		public TruCoreTransactionException(string message) : base(message)
		{ }

		public TruCoreTransactionException(string message, Exception innerException) : base(message, innerException)
		{ }

		protected TruCoreTransactionException(SerializationInfo info, StreamingContext context) : base(info, context)
		{ }
	}
}
