/*
 * Failure raised by file transfers, such as a path outside its folder or a wrapped decryption
 * error.
 */
using System;
using System.Runtime.Serialization;

namespace Aras.Server.FileExchange.DorteRo
{
   [Serializable]
   public class TruFileTransferException : Exception
   {
      public TruFileTransferException()
      { }

      public TruFileTransferException(string message) : base(message)
      { }

      public TruFileTransferException(string message, Exception innerException)
         : base(message, innerException)
      { }

      /// <summary>
      /// Lets a serialized instance be rebuilt, as a [Serializable] exception needs.
      /// </summary>
      protected TruFileTransferException(SerializationInfo info, StreamingContext context)
         : base(info, context)
      { }
   }
}
