/*
 * Exception type that the ItemTypeInfo lookups throw when a server reply is an error, carrying the
 * server's error detail as its message, with standard serialization support.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Client.Controls
{
	[Serializable]
	public class InnovatorServerException : Exception
	{
		public InnovatorServerException()
			: base()
		{
		}

		public InnovatorServerException(string message)
			: base(message)
		{
		}

		public InnovatorServerException(string message, Exception innerException)
			: base(message, innerException)
		{
		}

		protected InnovatorServerException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
		}
	}
}
