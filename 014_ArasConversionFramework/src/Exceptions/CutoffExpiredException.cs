/*
 * Serializable exception that ConversionTaskEventHandler.Execute throws when a handler has run
 * past the rule's cutoff, counted in hours from its first start. The protected constructor and
 * GetObjectData only pass through to Exception's serialization.
 */
using System;
using System.Runtime.Serialization;
using System.Security;

namespace Aras.ConversionFramework.Exceptions {
	[Serializable]
	public class CutoffExpiredException : Exception {
		protected CutoffExpiredException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext) {}
		public CutoffExpiredException() : base() {}
		public CutoffExpiredException(string message) : base(message) {}
		public CutoffExpiredException(string message, Exception ex) : base(message, ex) {}
		[SecurityCritical]
		public override void GetObjectData(SerializationInfo info, StreamingContext context) {
			base.GetObjectData(info, context);
		}
	}
}
