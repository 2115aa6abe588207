/*
 * Declares specific server exceptions. The InnovatorServerException subclasses pass a SOAP-ENV
 * qualified fault code name to the base, and ToSoapFault emits that code. Their parameterless and
 * message-only constructors set no code, so the base falls back to the general server fault. The
 * token exceptions derive straight from Exception and have no SOAP fault conversion of their own.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Serialization;
using System.Xml;

namespace Aras.Server.Core
{
	/// <summary>
	/// Indicates when activity is cloning twice and error is raised
	/// </summary>
	[Serializable]
	public class ActivityIsClonedAlreadyException : InnovatorServerException
	{
		/// <summary>
		/// The fault code becomes Server.ActivityIsClonedAlreadyException in the SOAP-ENV
		/// namespace, with the message as fault string.
		/// </summary>
		public ActivityIsClonedAlreadyException(string faultMessage)
			: base(new XmlQualifiedName(@"Server.ActivityIsClonedAlreadyException", @"SOAP-ENV"), faultMessage ) { }


		protected ActivityIsClonedAlreadyException(SerializationInfo info, StreamingContext context) : base(info, context){}

		public ActivityIsClonedAlreadyException() { }
		
		public ActivityIsClonedAlreadyException(string message, Exception exception) : base(message, exception) { }

	}

	/// <summary>
	/// Thrown when attempt to login a user who is already logged in ( with a different session ). 
	/// </summary>
	[Serializable]
	public class AlreadyLoggedInException : InnovatorServerException
	{
		/// <summary>
		/// The parameterless form supplies a fixed fault code and an HTML-formatted message; the
		/// message-only form has neither and falls back to the general fault.
		/// </summary>
		public AlreadyLoggedInException() : base(new XmlQualifiedName("Server.Authentication.AlreadyLoggedIn", "SOAP-ENV"), @"You are already logged in with different credentials.<br/><b>Note</b>: If you are trying to log into Innovator a second time from the same client machine, you will need to do so from a new internet browser window.") { }
		public AlreadyLoggedInException(string message) : base(message) {}
		public AlreadyLoggedInException(string message, Exception exception) : base(message, exception) { }
		protected AlreadyLoggedInException(SerializationInfo info, StreamingContext context) : base(info, context) { }
	}

	/// <summary>
	/// Indicates Ambiguous criteria.
	/// </summary>
	[Serializable]
	public class AmbiguousCriteriaException : InnovatorServerException
	{
		/// <summary>
		/// Only this constructor sets the Server.AmbiguousCriteriaException fault code.
		/// </summary>
		public AmbiguousCriteriaException(string faultMessage) : base(new XmlQualifiedName(@"Server.AmbiguousCriteriaException", @"SOAP-ENV"), faultMessage) { }

		public AmbiguousCriteriaException()
		{
		}

		protected AmbiguousCriteriaException(SerializationInfo info, StreamingContext context) 
			: base(info, context)
		{
		}

		public AmbiguousCriteriaException(string message, Exception innerException) : base(message, innerException) { }
	}

	/// <summary>
	/// Indicates when child item should not be cloned without Attribute Id
	/// </summary>
	[Serializable]
	public class AttributeIdIsMissingException : InnovatorServerException
	{
		/// <summary>
		/// Only this constructor sets the Server.AttributeIdIsMissingException fault code.
		/// </summary>
		public AttributeIdIsMissingException(string faultMessage)
			: base(new XmlQualifiedName(@"Server.AttributeIdIsMissingException", @"SOAP-ENV"), faultMessage){}

		public AttributeIdIsMissingException()
		{
		}

		protected AttributeIdIsMissingException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
		}

		public AttributeIdIsMissingException(string message, Exception innerException) : base(message, innerException) { }
	}

    /// <summary>
    /// Indicates problems with token string format.
    /// </summary>
    [Serializable]
	public class AuthenticationBrokerValidationException : Exception
    {
        protected AuthenticationBrokerValidationException(SerializationInfo info, StreamingContext context) : base(info, context) {}
        public AuthenticationBrokerValidationException(string message) : base(message) {}
        public AuthenticationBrokerValidationException(string message, Exception exception) : base(message, exception) { }
        public AuthenticationBrokerValidationException() {}
    }

    /// <summary>
    /// Indicates token timeout.
    /// </summary>
    [Serializable]
    public class TokenTimeoutException : AuthenticationBrokerValidationException
    {
        /// <summary>
        /// Message is fixed, so any text passed to a constructor is not what Message reports.
        /// </summary>
        public override string Message
        {
            get
            {
                return "Time out for this token";
            }
        }

        protected TokenTimeoutException(SerializationInfo info, StreamingContext context) :base(info, context){}

        public TokenTimeoutException(string message) : base(message){}

        public TokenTimeoutException(string message, Exception exception) : base(message, exception){}

        public TokenTimeoutException() {}
    }
}
