/*
 * Runs a batch of file encryptions or decryptions described by an XML configuration file.
 * FileEncryptOrDecrypt gathers the action, hex-encoded keys and input/output path pairs into
 * lists. For each pair it either zips the input into a temporary file and streams that through a
 * FileEncryptingOutputStream, or reads the input through a FileDecryptingInputStream into a
 * temporary .zip and unpacks it. Both directions use the first collected private key and the whole
 * public key list. The private fields only carry the current pair of paths between the static
 * helpers.
 */
namespace Aras.Server.FileExchange.SelvaTia
{
    using System;
    using System.IO;
    using System.Collections;
    using System.Security.Cryptography;
    using System.Xml;
    using Aras.Net;
    using Ionic.Zip;

    public class FileEncryptionAndDecryption
    {
        private string _inputFile;
        private string _outputFile;

        /// <summary>
        /// Only FileEncryptOrDecrypt creates an instance, which serves as a holder for the current
        /// pair of paths.
        /// </summary>
        private FileEncryptionAndDecryption()
        {
            _inputFile = null;
            _outputFile = null;
        }   
        
        /// <summary>
        /// Each root child is matched by name, and its first child node supplies the value, usually
        /// a text node. Paths and further keys come from the nested levels below.
        /// </summary>
        public static void FileEncryptOrDecrypt(string pathConfig)
        {
            FileEncryptionAndDecryption aFead = new FileEncryptionAndDecryption();
            // Keys from SENDERPUBLICKEY and nested PUBLICKEY elements share one list, and
            // SENDERPRIVATEKEY and RECEIVERPRIVATEKEY share the other.
            ArrayList senderPublicKeys = new ArrayList(2);          
            ArrayList senderPrivateKeys = new ArrayList(2);

            string action = null;
            ArrayList inputFiles = new ArrayList(2);
            ArrayList outputFiles = new ArrayList(2);

            XmlDocument config = WindowsAuthenticationHelper.CreateXmlDocument();
            config.Load(pathConfig);
            XmlElement root = config.DocumentElement;
            XmlNodeList listRoot = root.ChildNodes;
            int count = listRoot.Count;
            for (int numElement = 0; numElement < count; numElement++)
            {
                XmlNode childNode1 = listRoot.Item(numElement);
                XmlNodeList listChildNode1 = childNode1.ChildNodes;
                XmlNode childNode2 = listChildNode1.Item(0);
                if (childNode1.Name.Equals("ACTION"))
                {
                    action = childNode2.Value;
                }
                else if (childNode1.Name.Equals("SENDERPUBLICKEY"))
                {
                    byte[] hexData1 = GetHexParameter(childNode2.Value);

                    if (hexData1 == null)
                    {
                        // GetHexParameter returns null only for null text. This break leaves the
                        // loop over root children, so later configuration elements are not read.
                        break;
                    }

                    senderPublicKeys.Add(new AwPublicKey(hexData1));
                }
                else if (childNode1.Name.Equals("SENDERPRIVATEKEY"))
                {
                    byte[] hexData1 = GetHexParameter(childNode2.Value);

                    if (hexData1 == null)
                    {
                        break;
                    }

                    senderPrivateKeys.Add(new AwPrivateKey(hexData1));
                }

                // For nested input, the names of the outer two levels are not checked. In
                // <FILES><FILE><INPUTFILE>a</INPUTFILE><OUTPUTFILE>b</OUTPUTFILE></FILE></FILES>,
                // each FILE's children are matched, adding "a" and "b".
                if (childNode2.HasChildNodes)
                {
                    XmlNodeList listNodeRoot = childNode1.ChildNodes;

                    int count2 = listNodeRoot.Count;

                    for (int index = 0; index < count2; index++)
                    {
                        XmlNode childNodeRoot = listNodeRoot.Item(index);
                        XmlNodeList listNodeRoot2 = childNodeRoot.ChildNodes;
                        int count3 = listNodeRoot2.Count;
                        for (int indexRoot2 = 0; indexRoot2 < count3; indexRoot2++)
                        {
                            XmlNode childNodeRoot2 = listNodeRoot2.Item(indexRoot2);
                            XmlNodeList lsitNodeRoot2 = childNodeRoot2.ChildNodes;
                            XmlNode childNode = lsitNodeRoot2.Item(0);
                            if (childNodeRoot2.Name.Equals("INPUTFILE"))
                            {
                                inputFiles.Add(childNode.Value);
                            }
                            else if (childNodeRoot2.Name.Equals("OUTPUTFILE"))
                            {
                                outputFiles.Add(childNode.Value);
                            }
                            else if (childNodeRoot2.Name.Equals("PUBLICKEY"))
                            {
                                byte[] hexData = GetHexParameter(childNode.Value);

                                if (hexData == null)
                                {
                                    // This break only leaves the loop over the current child's
                                    // elements.
                                    break;
                                }

                                senderPublicKeys.Add(new AwPublicKey(hexData));
                            }
                            else if (childNodeRoot2.Name.Equals("RECEIVERPRIVATEKEY"))
                            {
                                byte[] hexData = GetHexParameter(childNode.Value);

                                if (hexData == null)
                                {
                                    break;
                                }

                                senderPrivateKeys.Add(new AwPrivateKey(hexData));
                            }
                        }
                    }
                }
            }

            // Inputs and outputs pair by index. The action is compared case-sensitively, and any
            // value other than the two shown does nothing for that pair.
            for (int fileIndex = 0; fileIndex < inputFiles.Count; fileIndex++)
            {
                aFead._inputFile = (string)inputFiles[fileIndex];
                aFead._outputFile = (string)outputFiles[fileIndex];

                if (action.Equals("Encryption"))
                {
                    // The stream writes the header and key records to the output path as soon as
                    // it is constructed.
                    FileEncryptingOutputStream fileSystemOutputStream = GetOutputStream(senderPublicKeys, senderPrivateKeys, aFead);

                    FileInfo fileInputFile = new FileInfo(aFead._inputFile);

                    // ZipUpFile disposes the stream, which writes the footer and signature.
                    ZipUpFile(fileSystemOutputStream, fileInputFile);
                }
                else if (action.Equals("Decryption"))
                {
                    //NOTE: decrypt
                    FileInfo tempZipFile = new FileInfo(aFead._outputFile + ".zip");

                    // The decrypted zip goes to a temporary file named after the output path with
                    // ".zip" added, and is deleted after unpacking.
                    using (FileStream fs_tmp = GetDownloadFilter(senderPublicKeys, senderPrivateKeys, aFead))
                    {
                        using (FileStream fs = tempZipFile.Create())
                        {
                            byte[] buffer = new byte[4096];
                            int data;

                            // Read to the end, so that the last block is deciphered and the footer
                            // and signature are checked.
                            while ((data = fs_tmp.Read(buffer, 0, buffer.Length)) != 0)
                            {
                                fs.Write(buffer, 0, data);
                            }                          
                        }                                                                     
                    }

                    UnzipFile(tempZipFile.FullName, aFead._outputFile);
                    tempZipFile.Delete();
                }
            }
        }

        //NOTE: using DotNetZip.dll
        private static void UnzipFile(string path, string output)
        {
            // Every entry is written to the same output path, so with several entries only the
            // last one remains. An archive with no entries throws IOException.
            using (ZipInputStream zipIn = new ZipInputStream(path))
            {
                int fileCount = 0;
                ZipEntry entry;

                while ((entry = zipIn.GetNextEntry()) != null)
                {
                    // Wrapping the name in slashes also catches ".." at the start or end. "a/../b"
                    // becomes "/a/../b/" and is rejected, while "..a" becomes "/..a/" and passes.
                    if (("/" + entry.FileName + "/").IndexOf("/../", StringComparison.OrdinalIgnoreCase) != -1 )
                    {
                        //At this point throw an exception because anything that tries to do this should be
                        //considered malicous. If the library fixes it later then great we just won't be able to
                        //extract that file.                                      
                        throw new ZipException("Insecure entry in zip file (" + entry.FileName +")");
                    }

                    // The entry's own name is not used, and Create truncates any existing output
                    // file.
                    FileInfo fileOutput = new FileInfo(output);

                    using (FileStream writer = fileOutput.Create())
                    {
                        byte[] buffer = new byte[4096];
                        int read;

                        while ((read = zipIn.Read(buffer, 0, buffer.Length)) != 0)
                        {
                            writer.Write(buffer, 0, read);
                        }
                    }

                    ++fileCount;
                }

                if (fileCount == 0)
                {
                    throw new IOException("File is not a zip file after decryption (FILENAME:)");
                }
            }
        }
        
        /// <summary>
        /// An empty ForwardingInfo is passed in. Every collected public key goes in as an array,
        /// and the first private key is used, so an empty private list throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        private static FileStream GetDownloadFilter(ArrayList alist, IList aPrivateList, FileEncryptionAndDecryption aFead)
        {
            ForwardingInfo forwarding = new ForwardingInfo();
            AwPublicKey[] publicKey = (AwPublicKey[])alist.ToArray(typeof(AwPublicKey)); 
            AwPrivateKey privateKey = (AwPrivateKey)aPrivateList[0];

            return new FileDecryptingInputStream(aFead._inputFile, publicKey, privateKey, forwarding);
        }
       
        /// <summary>
        /// With no forwarded key or signature, the stream generates a fresh session key. Every
        /// public key in the list, including SENDERPUBLICKEY entries, becomes a recipient.
        /// </summary>
        private static FileEncryptingOutputStream GetOutputStream(ArrayList aList, IList aPrivateList, 
            FileEncryptionAndDecryption aFead)
        {
            AwPublicKey[] publicKeys = (AwPublicKey[])aList.ToArray(typeof(AwPublicKey));
            AwPrivateKey privateKey = (AwPrivateKey)aPrivateList[0];

            // The generator is disposed on return, after the constructor has drawn all the random
            // bytes it uses.
            using (RandomNumberGenerator random = RandomNumberGenerator.Create())
            {
                return (new FileEncryptingOutputStream(aFead._outputFile, privateKey, publicKeys, null, 0, null, random));
            }
        }   

        /// <summary>
        /// Null text returns null, an odd length throws, and each character pair is parsed as base
        /// 16. For example, "0aFF" gives {0x0A, 0xFF}. Non-hex characters end as ArgumentException.
        /// </summary>
        private static byte[] GetHexParameter(string name)
        {
            string hex = name;
            if (hex == null)
            {
                return null;
            }

            if ((hex.Length % 2) != 0)
            {
                throw new ArgumentException("Length not even");
            }

            byte[] hexData = new byte[hex.Length / 2];
            try
            {
                for (int i = 0; i < hex.Length; i += 2)
                {
                    hexData[i / 2] = (byte)Convert.ToInt32(hex.Substring(i, 2), 16);
                }
            }
            catch (Exception E)
            {
                throw new ArgumentException("Invalid hex data: " + E.Message);
            }
            return hexData;
        }
        
        private static void ZipUpFile(FileEncryptingOutputStream @out, FileInfo file)
        {
            // The zip is written to a temporary file and then copied into the encrypting stream:
            // the zip writer seeks back to patch the entry header, and enciphered bytes can't be
            // rewritten in place.
            string zipPath = Path.GetTempFileName();
            try
            {
                using (ZipOutputStream zipFile = new ZipOutputStream(File.Create(zipPath)))
                {
                    // The entry is named with the file name only, without its directory.
                    zipFile.PutNextEntry(file.Name);

                    using (FileStream fileToInputtIntoZip = file.OpenRead())
                    {
                        byte[] Buffer = new byte[4096];
                        int read;
                        while ((read = fileToInputtIntoZip.Read(Buffer, 0, Buffer.Length)) != 0)
                        {
                            zipFile.Write(Buffer, 0, read);
                        }
                    }
                }

                // Disposing @out runs its Close, which finishes the cipher and appends the footer
                // and signature. CopyTo goes through the overridden Write.
                using (@out)
                using (FileStream zipped = File.OpenRead(zipPath))
                {
                    zipped.CopyTo(@out);
                }
            }
            finally
            {
                // Path.GetTempFileName already created the file, so it is removed here whether
                // zipping or encrypting succeeded or failed.
                File.Delete(zipPath);
            }
        }
    }
}
