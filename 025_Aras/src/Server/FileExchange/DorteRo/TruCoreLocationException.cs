/*
 * Exception for location failures. It has the usual four constructors, and the protected one
 * rebuilds an instance from serialized data, which the Serializable attribute needs.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace Aras.Server.FileExchange.DorteRo
{
	[Serializable]
	public class TruCoreLocationException : Exception
	{
		public TruCoreLocationException()
		{ }

		public TruCoreLocationException(string message) : base(message)
		{ }

		public TruCoreLocationException(string message, Exception innerException) : base(message, innerException)
		{ }

		protected TruCoreLocationException(SerializationInfo info, StreamingContext context) : base(info, context)
		{ }
	}
}
