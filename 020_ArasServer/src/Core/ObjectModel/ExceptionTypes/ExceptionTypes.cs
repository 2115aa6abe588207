/*
 * A small serializable exception hierarchy for the item object model: one base type derived from
 * Exception and four subclasses that add no members. Each type offers the four usual constructors:
 * none, message, message with inner exception, and the protected serialization constructor.
 * Catching BaseItemObjectException therefore covers every failure raised through these types. In
 * the code here, ItemObjectExtension throws the expression error, ItemObject.DefineProperty throws
 * the duplicate-name error, and Property<T>.Value throws the two value errors.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.Core.ObjectModel.ExceptionTypes
{
    /// <summary>
    /// Root of the hierarchy; subclasses chain every constructor to it, so message and inner
    /// exception behave exactly as in Exception.
    /// </summary>
    [Serializable()]
    public class BaseItemObjectException : Exception
    {
        public BaseItemObjectException()
        {
        }

        public BaseItemObjectException(string message, Exception exception) : base(message, exception)
        {
        }

        /// <summary>
        /// Used by runtime serialization to rebuild the exception from SerializationInfo; each
        /// subclass forwards its own protected constructor here.
        /// </summary>
        protected BaseItemObjectException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext)
        {
        }

        public BaseItemObjectException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// Raised by GetPropertyName when a lambda body is not a member access; it is thrown with the
    /// parameterless constructor, so it carries only the default message.
    /// </summary>
    [Serializable()]
    public class InvalidExpressionException : BaseItemObjectException
    {
        public InvalidExpressionException()
        {
        }

        public InvalidExpressionException(string message, Exception exception) : base(message, exception)
        {
        }

        protected InvalidExpressionException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext)
        {
        }

        public InvalidExpressionException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// Raised by ItemObject.DefineProperty in place of the ArgumentException from Dictionary.Add;
    /// that original exception is not kept as the inner exception.
    /// </summary>
    [Serializable()]
    public class PropertyAlreadyExistsException : BaseItemObjectException
    {
        public PropertyAlreadyExistsException()
        {
        }

        public PropertyAlreadyExistsException(string message, Exception exception) : base(message, exception)
        {
        }

        protected PropertyAlreadyExistsException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext)
        {
        }

        public PropertyAlreadyExistsException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// Raised by the Property&lt;T&gt;.Value setter when null is written to a property defined as
    /// not nullable.
    /// </summary>
    [Serializable()]
    public class PropertyIsNotNullableException : BaseItemObjectException
    {
        public PropertyIsNotNullableException()
        {
        }

        public PropertyIsNotNullableException(string message, Exception exception) : base(message, exception)
        {
        }

        protected PropertyIsNotNullableException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext)
        {
        }

        public PropertyIsNotNullableException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// Raised by the Property&lt;T&gt;.Value getter while the property has no value yet, either
    /// freshly created or reset by Cleanup.
    /// </summary>
    [Serializable()]
    public class PropertyIsUnknownException : BaseItemObjectException
    {
        public PropertyIsUnknownException()
        {
        }

        public PropertyIsUnknownException(string message, Exception exception) : base(message, exception)
        {
        }

        protected PropertyIsUnknownException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext)
        {
        }

        public PropertyIsUnknownException(string message) : base(message)
        {
        }
    }
}
