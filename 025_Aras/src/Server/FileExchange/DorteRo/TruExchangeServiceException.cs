/*
 * Exception for exchange service failures. It has the usual constructor set, plus a protected
 * serialization constructor so the Serializable attribute can recreate instances.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace Aras.Server.FileExchange.DorteRo
{
	[Serializable]
	public class TruExchangeServiceException : Exception
	{
		public TruExchangeServiceException()
		{ }

		public TruExchangeServiceException(string message) : base(message)
		{ }

		public TruExchangeServiceException(string message, Exception innerException) : base(message, innerException)
		{ }

		protected TruExchangeServiceException(SerializationInfo info, StreamingContext context) : base(info, context)
		{ }
	}
}
