/*
 * Supplies an AES algorithm whose key and IV are shared through a distributed synchronizer, and
 * uses it to encrypt Unicode strings and decrypt bytes back to strings. GetSymmetricAlgorithm
 * locks on the create-private-key action and acquires the stored key/IV text. It parses that text
 * as a serialized tuple, falls back to reading XML elements, or generates a new pair when nothing
 * is stored. It then writes the pair back through Release. DecryptBytes calls it once, and if
 * decryption fails it resets the synchronizer cache and calls it a second time.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Xml;
using System.Xml.XPath;
using System.Globalization;
using System.Runtime.Serialization;
using System.Text;
using System.Linq;

namespace Aras.Common.Cryptography
{
    static class SymmetricAlgorithms
    {
        /// <summary>
        /// The provider is handed to the caller, which disposes it, so it is not disposed here.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Reliability", "CA2000:Dispose objects before losing scope")]
        private static SymmetricAlgorithm GetSymmetricAlgorithm(IStorage context, out IDistributedSynchronizer sync)
        {
            var result = new AesCryptoServiceProvider();
            var action = AtomicAction.CreatePrivateKey;

            // The synchronizer is passed out so DecryptBytes can reset its cache after a failed
            // decryption.
            sync = DistributedSynchronizerFactory.GetSynchronizer(context);

            // Acquire and the matching Release below both happen inside this lock for the same
            // action.
            lock (sync.GetLockObject(action))
            {
                var keyIV = sync.Acquire(action, context);

                // A null result means no key is stored yet, so a new pair is generated in the else
                // branch.
                if (keyIV != null)
                {
                    // The stored text is turned into ASCII bytes so both the serializer and the
                    // XML reader can read it as a stream.
                    using (MemoryStream keyIVStream = new MemoryStream(Encoding.ASCII.GetBytes(keyIV.ToString())))
                    {
                        // The first attempt reads the text with the shared DataContractSerializer,
                        // expecting a tuple of key bytes and IV bytes.
                        try
                        {
                            //try to read fromJSON format
                            var tuple = (Tuple<byte[], byte[]>)serializer.ReadObject(keyIVStream);
                            result.Key = tuple.Item1;
                            result.IV = tuple.Item2;
                        }
                        catch (ArgumentException)
                        {
                            //fallback to read fromXMLformat
                            keyIVStream.Seek(0, SeekOrigin.Begin);
                            // The stream is rewound because the failed read may have moved its
                            // position; DTDs are prohibited and no resolver is set.
                            XPathDocument xpath;
                            using (XmlReader reader = XmlReader.Create(keyIVStream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
                            {
                                xpath = new XPathDocument(reader);
                            }
                            var xPathNav = xpath.CreateNavigator();
                            // This moves to the root element, whose child elements hold Base64
                            // values: the first child becomes the Key and every later child is
                            // written to the IV, so with two children the second is the IV.
                            xPathNav.MoveToFirstChild();
                            var xPathIt = xPathNav.SelectChildren(XPathNodeType.Element);
                            bool isKey = true;
                            while (xPathIt.MoveNext())
                            {
                                var data = Convert.FromBase64String(xPathIt.Current.Value);
                                if (isKey)
                                {
                                    result.Key = data;
                                    isKey = false;
                                }
                                else
                                    result.IV = data;
                            }
                        }
                    }
                }
                else
                {
                    // With no stored pair, a random key and IV are created and then published
                    // below for later callers.
                    result.GenerateKey();
                    result.GenerateIV();
                }

                // Whether loaded or generated, the pair is serialized again and passed to Release,
                // so the synchronizer holds the current key and IV.
                using (MemoryStream memStream = new MemoryStream())
                {
                    try
                    {
                        serializer.WriteObject(memStream, new Tuple<byte[], byte[]>(result.Key, result.IV));
                    }
                    catch (ArgumentException)
                    {
                        // If the serializer throws, the same tuple is written by hand as XML with
                        // Base64 element values, which the XML fallback above can read back.
                        String tempstring = string.Format(CultureInfo.InvariantCulture, "<TupleOfbase64Binarybase64Binary xmlns=\"http://schemas.datacontract.org/2004/07/System\" xmlns:i=\"http://www.w3.org/2001/XMLSchema-instance\"><m_Item1>{0}</m_Item1><m_Item2>{1}</m_Item2></TupleOfbase64Binarybase64Binary>", Convert.ToBase64String(result.Key), Convert.ToBase64String(result.IV));
                        var data = Encoding.ASCII.GetBytes(tempstring);
                        memStream.Write(data, 0, data.Length);
                    }

                    memStream.Seek(0, SeekOrigin.Begin);
                    sync.Release(action, context, Encoding.ASCII.GetString(memStream.ToArray()));
                }

            }
            return result;
        }

        /// <summary>
        /// Makes at most two attempts. The first uses the current key; on a CryptographicException
        /// it resets the cached key entry so the second GetSymmetricAlgorithm call acquires it
        /// again. A failure on the second attempt is rethrown. Output is read as UTF-16, matching
        /// EncryptString.
        /// </summary>
        internal static string DecryptBytes(IStorage context, byte[] inBytes)
        {
            for (int i = 0; i < 2; ++i)
            {
                IDistributedSynchronizer sync;

                using (SymmetricAlgorithm dataDecryptor = GetSymmetricAlgorithm(context, out sync))
                {
                    byte[] outBytes = null;
                    try
                    {
                        outBytes = dataDecryptor.CreateDecryptor().TransformFinalBlock(inBytes, 0, inBytes.Length);
                    }
                    catch (CryptographicException) //try one more time with key from database
                    {
                        if (i == 0)
                            sync.ResetCache(AtomicAction.CreatePrivateKey.ToString(), context);
                        else
                            throw;
                    }

                    if (outBytes != null)
                        return Encoding.Unicode.GetString(outBytes);
                }
            }

            // Reached only if neither attempt returned decrypted bytes or threw.
            throw new CryptographicException("Decrypting failed");
        }

        /// <summary>
        /// Encodes the string as UTF-16 and encrypts it in one final block with a new provider
        /// holding the shared key and IV.
        /// </summary>
        internal static byte[] EncryptString(IStorage context, string inString)
        {
            byte[] inBytes = Encoding.Unicode.GetBytes(inString);

            IDistributedSynchronizer sync;

            using (SymmetricAlgorithm dataEncryptor = GetSymmetricAlgorithm(context, out sync))
            {
                byte[] outBytes = dataEncryptor.CreateEncryptor().TransformFinalBlock(inBytes, 0, inBytes.Length);
                return outBytes;
            }
        }

        /// <summary>
        /// One serializer for the key/IV tuple, used both to read stored pairs and to write them
        /// back.
        /// </summary>
        private static DataContractSerializer serializer = new DataContractSerializer(typeof(Tuple<byte[], byte[]>));
    }
}
