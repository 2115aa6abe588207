/*
 * Writes an encrypted, signed file. The constructor writes a fixed header, one RSA-encrypted
 * session-key record per recipient key, a short trailer and any forwarded signature, then sets up
 * AES-CBC with PKCS7 padding. Bytes passed to Write collect in a 4096-byte buffer, which WriteOut
 * sends to both the MD5withRSA signer and the cipher when it is full and on Flush or Close. Close
 * finishes the cipher, writes an 8-byte footer and then the signature at exactly the sender key's
 * block size, and closes the file whether or not those steps succeed. The signature covers the
 * timestamp, the sender key id, each recipient key id, any forwarded signature and all plaintext,
 * in that order.
 */
namespace Aras.Server.FileExchange.SelvaTia
{
    using System;
    using System.IO;
    using System.Collections.Generic;
    using System.Security.Cryptography;

    using Org.BouncyCastle.Crypto;
    using Org.BouncyCastle.Crypto.Engines;
    using Org.BouncyCastle.Crypto.Paddings;
    using Org.BouncyCastle.Crypto.Encodings;
    using Org.BouncyCastle.Crypto.Modes;
    using Org.BouncyCastle.Crypto.Parameters;
    using Org.BouncyCastle.Security;


    /// <summary>
    /// Header, key records, ciphertext and footer go straight to the file through base.Write, while
    /// the overridden Write routes the caller's data through the signer and the cipher.
    /// </summary>
    internal class FileEncryptingOutputStream : FileStream
    {
        /// <summary>
        /// ProcessBytes may hold back an incomplete block, and only DoFinal in Close releases it
        /// along with the padding.
        /// </summary>
        private readonly BufferedBlockCipher _aesCipher;
        private readonly Org.BouncyCastle.Crypto.ISigner _signer;
        /// <summary>
        /// The sender key's block size in bytes, at most 128. It is written into the header and is
        /// the exact length of the trailing signature.
        /// </summary>
        private readonly int _sigLen;

        /// <summary>
        /// Plaintext staging area. _numOrigBytes counts how many of its bytes are filled and not
        /// yet encrypted.
        /// </summary>
        private readonly byte[] _origBuffer;
        /// <summary>
        /// Sized to the cipher's output size for a full buffer plus one spare block, so neither
        /// ProcessBytes on 4096 bytes nor DoFinal can overrun it.
        /// </summary>
        private readonly byte[] _encryptedBuffer;
        private int _numOrigBytes;
        /// <summary>
        /// Running count of ciphertext bytes after the key records. Close writes it into the
        /// unsigned footer.
        /// </summary>
        private int _totalEncryptedBytes;
        /// <summary>
        /// Read and reset by CanSeek. When it is false, CanSeek reports false exactly once and then
        /// sets it back to true.
        /// </summary>
        private bool _canSeek = true;

        public bool BoolSeek
        {
            set
            {
                _canSeek = value;
            }
            get
            {
                return _canSeek;
            }
        }

        /// <summary>
        /// Preconditions: at least one destination key, a sender key block size of at most 128, and
        /// each recipient block size from 64 to 128. The base constructor creates or truncates the
        /// file before any check runs. Failures after signer setup are rethrown as
        /// ArgumentException carrying only the message.
        /// </summary>
        public FileEncryptingOutputStream(
            string awEncryptedFile, 
            AwPrivateKey myPrivateKey,
            IList<AwPublicKey> destinationPublicKeys,
            byte[] forwardedSessionKey,
            short bytesInForwardedSessionKey,
            byte[] forwardedSignature,
            RandomNumberGenerator random) : base(awEncryptedFile, FileMode.Create)
        {
            if (destinationPublicKeys.Count == 0)
            {
                throw new ArgumentException("Error in applet parameter Plugin-PublicKey1: missing required parameter");
            }        
            

            _signer = SignerUtilities.GetSigner("MD5withRSA");
            _sigLen = myPrivateKey.BlockSize;

            // 128 bytes is a 1024-bit RSA key.
            if (_sigLen > 128)
            {
                throw new ArgumentException("Private key is too large (" + _sigLen + " > " + 128 + ")");
            }
            
            // The signer must be initialised here, before any header field is fed to it below.
            _signer.Init(true, myPrivateKey.Parametrs);
  
            try
            {
                // Big-endian layout: marker at 0, header length 52 at 4, the value 3 at 8 and 12,
                // seconds since the Unix epoch at 16, forwarding flag at 20, forwarded signature
                // length at 24, signature length at 28, key version (short) at 32, and key id at
                // 36. The buffer is later reused for the 24-byte recipient records and the 4-byte
                // trailer.
                byte[] fileHeader = new byte[52];

                EncryptionUtil.int_to_big_endian(unchecked((int)0xDEADBEEF), fileHeader, 0); //returns tag value=-559038737 in file
                EncryptionUtil.int_to_big_endian(fileHeader.Length, fileHeader, 4);
                EncryptionUtil.int_to_big_endian(3, fileHeader, 8);
                EncryptionUtil.int_to_big_endian(3, fileHeader, 12);
                // Milliseconds divided by 1000 give whole seconds, cast to int.
                EncryptionUtil.int_to_big_endian((int)(DateTimeHelperClass.CurrentUnixTimeMillis() / 1000L), fileHeader, 16);

                if (forwardedSignature == null)
                {
                    EncryptionUtil.int_to_big_endian(0, fileHeader, 20);
                    EncryptionUtil.int_to_big_endian(0, fileHeader, 24);
                }
                else
                {
                    // The flag is 2 with a forwarded signature and 0 without one, and the length
                    // field matches.
                    EncryptionUtil.int_to_big_endian(2, fileHeader, 20);
                    EncryptionUtil.int_to_big_endian(forwardedSignature.Length, fileHeader, 24);
                }

                EncryptionUtil.int_to_big_endian(_sigLen, fileHeader, 28);
                EncryptionUtil.short_to_big_endian(myPrivateKey.KeyVersion, fileHeader, 32);
                EncryptionUtil.put_key_id(myPrivateKey.KeyId, fileHeader, 36);

                base.Write(fileHeader, 0, fileHeader.Length);

                // Only the timestamp (bytes 16..19) and the 16 bytes from offset 36 are signed,
                // not the rest of the header.
                _signer.BlockUpdate(fileHeader, 16, 4);
                _signer.BlockUpdate(fileHeader, 36, 16);

                //generate key and iv
                byte[] symmetricKeyData;
                byte[] iv;

                short bytesInSymmetricKeyData;

                if (forwardedSessionKey == null)
                {
                    // A fresh session uses a 32-byte AES key and a 16-byte IV from the supplied
                    // generator.
                    bytesInSymmetricKeyData = 32;
                    symmetricKeyData = new byte[bytesInSymmetricKeyData];
                    random.GetBytes(symmetricKeyData);
                    iv = new byte[16];
                    random.GetBytes(iv);
                }
                else
                {
                    //get decrypted key and iv from decrypted forwarded session
                    byte[][] DecryptedSessionKey = FileDecryptingInputStream.DecryptSymmetricKey(forwardedSessionKey, myPrivateKey, bytesInForwardedSessionKey);

                    // DecryptSymmetricKey yields the IV at index 0 and the key at index 1, and the
                    // key length comes from the caller's count.
                    iv = DecryptedSessionKey[0];
                    symmetricKeyData = DecryptedSessionKey[1];
                    bytesInSymmetricKeyData = bytesInForwardedSessionKey;
                }

                for (int i = 0; i < destinationPublicKeys.Count; i++)
                {
                    //Sanity tests for the mailbox' public key
                    int publicKeyDataLength = destinationPublicKeys[i].BlockSize;
                    if (publicKeyDataLength > 128)
                    {
                        throw new ArgumentException("Public key for mailbox " + destinationPublicKeys[i].KeyId + " is too large (" + publicKeyDataLength + " > " + 128 + ")");
                    }

                    // A recipient key under 128 bytes caps the key length at 16 from this record
                    // onward, and the trailer and AES key use the capped value. When forwarding, a
                    // 32-byte forwarded key meeting a 96-byte recipient key gives min(32,16)=16,
                    // which is not 32, so the constructor throws.
                    if (publicKeyDataLength < 128)
                    {
                        bytesInSymmetricKeyData = Math.Min(bytesInSymmetricKeyData, (short)16);

                        if ((forwardedSessionKey != null) && (bytesInSymmetricKeyData != bytesInForwardedSessionKey))
                        {
                            throw new ArgumentException("Public key for mailbox " + destinationPublicKeys[i].KeyId + " is too small to forward this file to");
                        }
                    }

                    // >= 512bits.  NOTE: If you change this, you may have to recalculate how big the encrypted session key will be!
                    if (publicKeyDataLength < 64)
                    {
                        throw new ArgumentException("public key is too small");
                    }

                    // Plain record: int 1, int 20, int IV length, IV, int key length, key. With a
                    // 16-byte IV and a 32-byte key it is 16+16+32=64 bytes, which fits PKCS#1 v1.5
                    // in a 128-byte key (128-11=117). With a 64-byte key the 16-byte cap gives 48
                    // bytes, which fits in 64-11=53.
                    byte[] plainSessionKeyData = new byte[16 + iv.Length + bytesInSymmetricKeyData];
                    EncryptionUtil.int_to_big_endian(1, plainSessionKeyData, 0);
                    EncryptionUtil.int_to_big_endian(20, plainSessionKeyData, 4);
                    EncryptionUtil.int_to_big_endian(iv.Length, plainSessionKeyData, 8);
                    Array.Copy(iv, 0, plainSessionKeyData, 12, iv.Length);

                    EncryptionUtil.int_to_big_endian(bytesInSymmetricKeyData, plainSessionKeyData, 12 + iv.Length);
                    Array.Copy(symmetricKeyData, 0, plainSessionKeyData, 16 + iv.Length, bytesInSymmetricKeyData);

                    // A new engine is created for each recipient and encrypts with that
                    // recipient's public key.
                    Org.BouncyCastle.Crypto.IAsymmetricBlockCipher encryptEngine = new Pkcs1Encoding(new RsaEngine());
                    encryptEngine.Init(true, destinationPublicKeys[i].Parametrs);
                    byte[] encryptedSessionKeyData = encryptEngine.ProcessBlock(plainSessionKeyData, 0, plainSessionKeyData.Length);

                    // 24-byte record prefix: short marker, short key version, int encrypted
                    // length, and key id from offset 8. Only the key id bytes are signed, and the
                    // RSA block follows the prefix.
                    EncryptionUtil.short_to_big_endian(0xA69, fileHeader, 0);
                    EncryptionUtil.short_to_big_endian(destinationPublicKeys[i].KeyVersion, fileHeader, 2);
                    EncryptionUtil.int_to_big_endian(encryptedSessionKeyData.Length, fileHeader, 4);
                    EncryptionUtil.put_key_id(destinationPublicKeys[i].KeyId, fileHeader, 8);
                    _signer.BlockUpdate(fileHeader, 8, 16);
                    base.Write(fileHeader, 0, 24);
                    base.Write(encryptedSessionKeyData, 0, encryptedSessionKeyData.Length);
                }

                // After all records comes a 4-byte trailer: a short marker and the final AES key
                // length.
                EncryptionUtil.short_to_big_endian(0xD0A, fileHeader, 0);
                EncryptionUtil.short_to_big_endian(bytesInSymmetricKeyData, fileHeader, 2);
                base.Write(fileHeader, 0, 4);

                if (forwardedSignature != null)
                {
                    // The forwarded signature is copied raw into the file and also fed to the
                    // signer.
                    base.Write(forwardedSignature, 0, forwardedSignature.Length);
                    _signer.BlockUpdate(forwardedSignature, 0, forwardedSignature.Length);
                }

                // The AES key is built from the first bytesInSymmetricKeyData bytes, so it may be
                // shorter than the 32 generated.
                byte[] aesKeyData = EncryptionUtil.create_aes_key(symmetricKeyData, 0, bytesInSymmetricKeyData);
                KeyParameter aesKey = new KeyParameter(aesKeyData);
                ICipherParameters wci = new ParametersWithIV(aesKey, iv);

                PaddedBufferedBlockCipher aesCbcPkcs7CipherPadded = new PaddedBufferedBlockCipher(new CbcBlockCipher(new AesEngine()), new Pkcs7Padding());

                _aesCipher = aesCbcPkcs7CipherPadded;
                _aesCipher.Init(true, wci);
            }
            catch (Exception e)
            {
                // Cipher, RSA and decryption errors all surface as ArgumentException with the
                // message alone.
                throw new ArgumentException(e.Message);
            }

            _origBuffer = new byte[4096];
            _numOrigBytes = 0;
            _encryptedBuffer = new byte[_aesCipher.GetOutputSize(_origBuffer.Length) + _aesCipher.GetBlockSize()];
        }
        
        /// <summary>
        /// Signs the buffered plaintext, then encrypts it. The output may be smaller than the input
        /// or zero, because the cipher keeps an incomplete block. An empty buffer writes nothing.
        /// Errors are rethrown as IOException.
        /// </summary>
        private void WriteOut()
        {
            try
            {
                _signer.BlockUpdate(_origBuffer, 0, _numOrigBytes);
                int outputUpdateSize = _aesCipher.ProcessBytes(_origBuffer, 0, _numOrigBytes, _encryptedBuffer, 0);
                if (outputUpdateSize > 0)
                {
                    _totalEncryptedBytes += outputUpdateSize;
                    base.Write(_encryptedBuffer, 0, outputUpdateSize);
                }
                _numOrigBytes = 0;
            }
            catch (Exception except)
            {
                throw new IOException(except.Message);
            }

        }

        /// <summary>
        /// Only pushes staged plaintext into the cipher. Bytes the cipher holds back, and the
        /// padding, reach the file only in Close.
        /// </summary>
        public override void Flush()
        {

            WriteOut();
            base.Flush();
        }


        /* Stream methods */
        public override bool CanSeek
        {
            get
            {
                //needs seekable stream for setting position at postprocessing
                //case: activex, this stream used to create temp file for uploading
                if (BoolSeek)
                {
                    // With BoolSeek true, this reports the underlying file's answer.
                    return base.CanSeek;
                }
                else
                {
                    BoolSeek = true;
                    return false;
                }
            }
        }

        /// <summary>
        /// Bytes are copied one at a time into the staging buffer. A null array is ignored, and an
        /// offset or length outside the array throws IndexOutOfRangeException.
        /// </summary>
        public override void Write(byte[] array, int off, int length)
        {
            if (array != null)
            {
                for (int i = off; i < off + length; ++i)
                {
                    writeByte(array[i]);
                }
            }
        }

        private void writeByte(byte b)
        {
            // The buffer is emptied lazily, when a byte arrives and it is already full, so 4096
            // bytes can sit unencrypted until the next byte, Flush or Close.
            if (_numOrigBytes == _origBuffer.Length)
            {
                WriteOut();
            }
            _origBuffer[_numOrigBytes++] = b;
        }

        //StreamWriter don't use base.Close
        public override void Close()
        {
            try
            {
                // Order matters: the remaining plaintext must reach the signer and cipher before
                // DoFinal emits the padded last block, and the signature is generated only after
                // all plaintext is signed.
                WriteOut();
                int res = _aesCipher.DoFinal(_encryptedBuffer, 0);
                _totalEncryptedBytes += res;
                base.Write(_encryptedBuffer, 0, res);

                byte[] signature = _signer.GenerateSignature();
                int signatureStartPos = 0;
                // This fits the signature to _sigLen. With _sigLen 128, a 129-byte signature loses
                // its first byte, and a 127-byte one is copied after a leading zero byte.
                if (signature.Length > _sigLen)
                {
                    signatureStartPos = signature.Length - _sigLen;
                }

                int signatureTargetPos = 0;
                if (signature.Length < _sigLen)
                {
                    signatureTargetPos = _sigLen - signature.Length;
                }

                byte[] finalSignature = new byte[_sigLen];

                Array.Copy(signature, signatureStartPos, finalSignature, signatureTargetPos, finalSignature.Length - signatureTargetPos);

                // The footer holds the marker and the ciphertext byte count and is written before
                // the signature, but it is not signed.
                byte[] checkSumData = new byte[8];
                EncryptionUtil.int_to_big_endian(unchecked((int)0xDEADBEEF), checkSumData, 0);
                EncryptionUtil.int_to_big_endian(_totalEncryptedBytes, checkSumData, 4);
                base.Write(checkSumData, 0, checkSumData.Length);

                base.Write(finalSignature, 0, finalSignature.Length);        
            }
            catch (Exception e)
            {
                throw new IOException(e.Message);
            }
            finally
            {
                // The file is closed even when finishing the cipher or signature fails.
                base.Close();
            }
        }
    }
}
