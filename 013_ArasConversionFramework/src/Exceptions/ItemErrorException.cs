/*
 * Exception raised when an IOM item comes back as an error; built from that item, it takes its
 * message from the item's error string and keeps the item in Error.
 */
using System;
using System.Runtime.Serialization;
using System.Security;
using Aras.IOM;

namespace Aras.ConversionFramework.Exceptions
{
    /// <summary>
    /// Бросать это исключение при ошибкак IOM (Item.isError())
    /// </summary>
    [Serializable]
    public class ItemErrorException : Exception
    {
        //Important: This constructor is needed for serialization.
        protected ItemErrorException(SerializationInfo serializationInfo, StreamingContext streamingContext)
            : base(serializationInfo, streamingContext)
        { }

        public ItemErrorException() { }

        public ItemErrorException(string message) : base(message) { }

        public ItemErrorException(string message, Exception ex) : base(message, ex) { }

        /// <summary>
        /// Chains through the message constructor, so a null item throws ArgumentNullException
        /// before Error is set.
        /// </summary>
        public ItemErrorException(Item error) : this(GetErrorString(error))
        {
            Error = error;
        }

        /// <summary>
        /// Static, because it runs inside the constructor chain before the instance exists.
        /// </summary>
        private static string GetErrorString(Item error)
        {
            if (error == null)
                throw new ArgumentNullException("error");
            return error.getErrorString();
        }

        public Item Error { get; private set; }

        /// <summary>
        /// Adds nothing to the base data, so Error is not carried across serialization.
        /// </summary>
        [SecurityCritical]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
        }
    }
}
