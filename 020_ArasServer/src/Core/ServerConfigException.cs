/*
 * Derives straight from System.Exception, so it has no SOAP fault code and catch blocks for
 * InnovatorServerException don't catch it.
 */
using System;
using System.Runtime.Serialization;
namespace Aras.Server.Core
{
	[Serializable()]
	public class ServerConfigException : Exception
	{
		public ServerConfigException(string message): base(message) {}
		public ServerConfigException(): base() {}
		protected ServerConfigException(SerializationInfo info, StreamingContext context) : base(info, context) {}
		public ServerConfigException(string message, Exception innerException) : base(message, innerException) {}
	}
}
