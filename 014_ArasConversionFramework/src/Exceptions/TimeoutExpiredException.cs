/*
 * Serializable exception that ConversionTaskEventHandler.Execute throws when an OnConvert handler
 * stays InProgress longer than the rule's timeout, counted in minutes from its last run. Its
 * serialization members only defer to Exception.
 */
using System;
using System.Runtime.Serialization;
using System.Security;

namespace Aras.ConversionFramework.Exceptions {
	[Serializable]
	public class TimeoutExpiredException : Exception {
		protected TimeoutExpiredException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext) {}
		public TimeoutExpiredException() : base() {}
		public TimeoutExpiredException(string message) : base(message) {}
		public TimeoutExpiredException(string message, Exception ex) : base(message, ex) {}
		[SecurityCritical]
		public override void GetObjectData(SerializationInfo info, StreamingContext context) {
			base.GetObjectData(info, context);
		}
	}
}
