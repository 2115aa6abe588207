/*
 * Converts byte arrays to and from gzip or deflate form, chosen by a CompressionType value, using
 * the framework's compression streams. Any other type value passes the input through unchanged.
 * Decompressing a Stream first copies it into a byte array and then takes the array path. Every
 * step reads or writes through MemoryStreams, so the whole payload is held in memory. The class
 * holds no state and has only a private constructor, so callers use its static methods.
 */
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.IO.Compression;

namespace Aras.Common.Compression
{
    internal class Compressor
    {
        /// <summary>
        /// Chunk size for the copy loops; the buffers are one byte larger than this, so each Read
        /// asks for up to 257 bytes.
        /// </summary>
        private const int BufferSize = 256;
        private Compressor() { }

        internal static byte[] Decompress(byte[] data, CompressionType type)
        {
            MemoryStream input = null;
            byte[] resultData;

            try
            {
                if (type == CompressionType.gzip)
                {
                    input = new MemoryStream(data);
                    using (GZipStream decompressStream = new GZipStream(input, CompressionMode.Decompress))
                    {
                        // Ownership of the MemoryStream passes to the decompression stream here,
                        // and disposing that stream closes it; the finally block disposes input
                        // only when the wrapper's constructor threw before taking it.
                        input = null;
                        resultData = GetResultBytes(decompressStream);
                    }
                }
                else if (type == CompressionType.deflate)
                {
                    input = new MemoryStream(data);
                    using (DeflateStream decompressStream = new DeflateStream(input, CompressionMode.Decompress))
                    {
                        input = null;
                        resultData = GetResultBytes(decompressStream);
                    }
                }
                else
                {
                    // Any type other than gzip or deflate returns the caller's own array, not a
                    // copy.
                    resultData = data;
                }
            }
            finally
            {
                if (input != null)
                {
                    input.Dispose();
                }
            }
            return resultData;
        }

        private static byte[] GetResultBytes(Stream stream)
        {
            using (MemoryStream output = new MemoryStream())
            {
                byte[] buffer = new byte[BufferSize + 1];
                // The loop reads until Read returns 0, because one Read may return fewer bytes
                // than remain; an empty or exhausted stream gives an empty array.
                var readBufferSize = stream.Read(buffer, 0, buffer.Length);

                while (readBufferSize > 0)
                {
                    output.Write(buffer, 0, readBufferSize);
                    readBufferSize = stream.Read(buffer, 0, buffer.Length);
                }

                return output.ToArray();
            }
        }

        internal static byte[] Decompress(Stream data, CompressionType type)
        {
            return Decompress(StreamToByteArray(data), type);
        }

        private static byte[] StreamToByteArray(Stream stream)
        {
            var resultStream = stream as MemoryStream;
            if (resultStream != null)
            {
                // A MemoryStream is copied whole through ToArray, whatever its Position; any other
                // stream is read from its current position to the end.
                return resultStream.ToArray();
            }

            var buffer = new byte[BufferSize + 1];
            using (MemoryStream output = new MemoryStream())
            {
                var readBufferSize = stream.Read(buffer, 0, buffer.Length);

                while (readBufferSize > 0)
                {
                    output.Write(buffer, 0, readBufferSize);
                    readBufferSize = stream.Read(buffer, 0, buffer.Length);
                }

                return output.ToArray();
            }
        }

        [SuppressMessage("Microsoft.Usage", "CA2202:Do not dispose objects multiple times")]
        internal static byte[] Compress(byte[] data, CompressionType type)
        {
            using (MemoryStream output = new MemoryStream())
            {
                if (type == CompressionType.gzip)
                {
                    using (GZipStream compressStream = new GZipStream(output, CompressionMode.Compress))
                    {
                        compressStream.Write(data, 0, data.Length);
                    }
                    // The compression stream must be disposed before ToArray, because disposing it
                    // writes the final compressed block. ToArray still works on the closed
                    // MemoryStream, and the outer using then disposes it a second time, which
                    // MemoryStream tolerates.
                    return output.ToArray();
                }
                if (type == CompressionType.deflate)
                {
                    using (DeflateStream compressStream = new DeflateStream(output, CompressionMode.Compress))
                    {
                        compressStream.Write(data, 0, data.Length);
                    }
                    return output.ToArray();
                }
                return data;
            }
        }
    }
}
