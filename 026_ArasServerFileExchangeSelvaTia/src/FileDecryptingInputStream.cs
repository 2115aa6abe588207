/*
 * Decrypts and verifies an encrypted file while it is read as a stream. The constructor parses the
 * fixed header and the list of destination entries. It finds the sender's public key and the
 * session key meant for the caller's private key or for a forwarder, then sets up an AES-CBC
 * decryptor and an MD5-with-RSA verifier. Read decrypts the file in chunks, always holding back
 * the trailing footer, and feeds every decrypted byte to the verifier. Once the data is exhausted,
 * it checks the footer signature. A ForwardingInfo object carries key, IV, sender and expected
 * signature from a type-2 file into the next stream built with it.
 */
using System;
using System.IO;
using System.Linq;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Encodings;
using Org.BouncyCastle.Crypto.Paddings;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;

namespace Aras.Server.FileExchange.SelvaTia
{
    class FileDecryptingInputStream : FileStream
    {
        /// <summary>
        /// Length of the footer signature; the whole footer is 8 bytes longer, a cookie word and
        /// four further bytes before the signature.
        /// </summary>
        readonly int _signatureLength;
        readonly BufferedBlockCipher _aesCipher;
        /// <summary>
        /// Fed, in order, with header bytes 16 to 19, the sender key ID, each destination key ID,
        /// any type-2 extra data and all plaintext; checked against the footer signature in Verify.
        /// </summary>
        readonly ISigner _signatureVerifier;
        /// <summary>
        /// Ciphertext window of 4096 bytes whose first _numOrigBytes are valid. Between reads it
        /// holds only the last _signatureLength + 8 bytes seen, which may be the footer and so must
        /// not reach the cipher.
        /// </summary>
        readonly byte[] _origBuffer;
        readonly byte[] _decryptedBuffer;
        int _numOrigBytes;
        /// <summary>
        /// Offset in _decryptedBuffer of the next plaintext byte to hand out.
        /// </summary>
        int _numUsedBytes;
        /// <summary>
        /// Plaintext bytes still waiting in _decryptedBuffer; Read fetches more ciphertext only
        /// when this is zero.
        /// </summary>
        int _numDecryptedBytes;
        bool _doneFinal;
        bool _doneVerify;

        /// <summary>
        /// Owned by the caller and rewritten by the constructor and by Verify, so its state passes
        /// from one file to the next.
        /// </summary>
        readonly ForwardingInfo _forwardingInfo;
        /// <summary>
        /// Extra data of a type-2 file, otherwise null; it becomes the expected signature for the
        /// next file only after this file's own signature verifies.
        /// </summary>
        readonly byte[] _newForwardedSignature;

		/// <summary>
		/// The base FileStream opens the file outside the try block, so open errors keep their own
		/// type. Every failure inside the try is rethrown as ArgumentException with only the
		/// message kept.
		/// </summary>
		public FileDecryptingInputStream (string awEncryptedFile, AwPublicKey[] sendersPublicKeys, AwPrivateKey myPrivateKeys, ForwardingInfo forwardingInfo) : base (awEncryptedFile, FileMode.Open)
		{
			_forwardingInfo = forwardingInfo;
			_origBuffer = new byte [4096];
			_signatureVerifier = SignerUtilities.GetSigner ("MD5withRSA");
			// Rejects every candidate sender key above 256 bytes (2048 bits) before the file is
			// read.
			for (int i = 0; i < sendersPublicKeys.Length; i++) {
				if (sendersPublicKeys [i].BlockSize > 256) {
					throw new KeyException ("Public key for mailbox " + sendersPublicKeys [i].KeyId + " is too large (" + sendersPublicKeys [i].BlockSize + " > " + 256 + ")");
				}
			}
			try {
				byte[] header = ReadHeader ();

				// Header fields sit at fixed offsets: type at 20, extra length at 24, signature
				// length at 28, and at 32 a short matched against the sender key's KeyVersion,
				// with the 16-byte sender key ID at 36.
				int type = EncryptionUtil.big_endian_to_int (header, 20);
				int extralen = EncryptionUtil.big_endian_to_int (header, 24);
				short symmkeySizeInBytes = EncryptionUtil.big_endian_to_short (header, 32);
				string senderKeyId = EncryptionUtil.get_key_id (header, 36);

				_signatureLength = EncryptionUtil.big_endian_to_int (header, 28);
				// The footer must fit in the 4096-byte window with room left for new ciphertext;
				// for example, a 128-byte signature reserves 136 bytes.
				if (_signatureLength + 8 >= _origBuffer.Length) {
					throw new ArgumentException ("Encrypted file signature is too large");
				}
				if (forwardingInfo.ForwardedSignature != null && _signatureLength != forwardingInfo.ForwardedSignature.Length) {
					throw new ArgumentException ("Encrypted file signature length doesn't match the forwarded one");
				}

				AwPublicKey sendersPublicKey = null;
				// The loop does not break, so if several keys match both ID and version, the last
				// one wins.
				for (int i = 0; i < sendersPublicKeys.Length; i++) {
					if (senderKeyId.Equals (sendersPublicKeys [i].KeyId) && symmkeySizeInBytes == sendersPublicKeys [i].KeyVersion) {
						sendersPublicKey = sendersPublicKeys [i];
					}
				}
				if (sendersPublicKey == null) {
					throw new ArgumentException ("Encrypted file has incorrect sender's key ID or key version (" + senderKeyId + ", " + symmkeySizeInBytes + ")");
				}
				_signatureVerifier.Init (false, sendersPublicKey.Parametrs);
				_signatureVerifier.BlockUpdate (header, 16, 4);
				_signatureVerifier.BlockUpdate (header, 36, 16);

				byte[] encryptedSymmetricKey = null;
				AwPrivateKey usedPrivateKeys = null;
				// Each pass reads one destination entry. ReadDestHeader returns a 4-byte array for
				// the terminating entry, which ends the loop with header still holding it.
				while (true) {
					header = ReadDestHeader ();
					if (header.Length < 24) {
						// End of headerBuffer data
						break;
					}
					var destinationKeyId = EncryptionUtil.get_key_id (header, 8);
					var destinationKeyVersion = EncryptionUtil.big_endian_to_short (header, 2);
					var symmkeyLen = EncryptionUtil.big_endian_to_int (header, 4);
					// Only the destination key ID is signed, not its version or encrypted key.
					_signatureVerifier.BlockUpdate (header, 8, 16);
					byte[] symmkey = new byte[symmkeyLen];
					// The encrypted key is read for every entry, matched or not, so the position
					// lands on the next entry. This calls the private helper on raw file bytes,
					// not Stream.ReadByte.
					ReadByte (symmkey, 0, symmkeyLen);
					// In forwarding mode the entry addressed to the previous sender is chosen, and
					// no private key is needed. Otherwise the entry must match both ID and version
					// of the caller's key. In both cases later matches overwrite earlier ones.
					if (forwardingInfo.ForwardedByKeyRef != null) {
						if (forwardingInfo.ForwardedByKeyRef.Equals (destinationKeyId, destinationKeyVersion)) {
							encryptedSymmetricKey = symmkey;
						}
					} else if (destinationKeyId.Equals (myPrivateKeys.KeyId)) {
						if (destinationKeyVersion == myPrivateKeys.KeyVersion) {
							encryptedSymmetricKey = symmkey;
							usedPrivateKeys = myPrivateKeys;
						}
					}
				}
				if (encryptedSymmetricKey == null) {
					if (forwardingInfo.ForwardedByKeyRef != null) {
						throw new System.ArgumentException ("Encrypted file doesn't have any destinations equal to the forwarder (" + forwardingInfo.ForwardedByKeyRef + ")");
					} else {
						throw new System.ArgumentException ("Encrypted file doesn't have any destinations in common with your private key file");
					}
				}
				// Records this file's sender as the forwarder for a following file; unless the
				// type is 2, it is cleared again below.
				forwardingInfo.ForwardedByKeyRef = new KeyRef (senderKeyId, symmkeySizeInBytes);
				// header now holds the terminator, whose short at offset 2 is the symmetric key
				// size, already checked by ReadDestHeader to be 1 to 32.
				short symmetricKeySizeInBytes = EncryptionUtil.big_endian_to_short (header, 2);
				_newForwardedSignature = null;
				// For type 2, the extra data sits between the destination list and the ciphertext
				// and is signed too.
				if (type == 2) {
					_newForwardedSignature = new byte[extralen];
					ReadByte (_newForwardedSignature, 0, extralen);
					_signatureVerifier.BlockUpdate (_newForwardedSignature, 0, _newForwardedSignature.Length);
				}
				// Preloads _signatureLength + 8 bytes so that Read always keeps that many in
				// reserve; with no ciphertext, these bytes are exactly the footer.
				ReadByte (_origBuffer, 0, _signatureLength + 8);
				_numUsedBytes = 0;
				_numDecryptedBytes = 0;
				_numOrigBytes = _signatureLength + 8;

				if (usedPrivateKeys != null) {
					// Rejects a private key above 128 bytes (1024 bits).
					if (usedPrivateKeys.BlockSize > 128) {
						throw new KeyException ("Private key is too large (" + usedPrivateKeys.BlockSize + " > " + 128 + ")");
					}
					// Skipped in forwarding mode, where the IV and key left in forwardingInfo by
					// the previous file are used instead.
					var keys = DecryptSymmetricKey (encryptedSymmetricKey, usedPrivateKeys, symmetricKeySizeInBytes);
					forwardingInfo.Iv = keys [0];
					forwardingInfo.SymmetricKey = keys [1];
				}

				// A key size of 16 to 31 gives AES-128 and 32 gives AES-256, while sizes under 16
				// are repeated to fill 16 bytes.
				byte[] keyMaterial = EncryptionUtil.create_aes_key (forwardingInfo.SymmetricKey, 0, symmetricKeySizeInBytes);
				KeyParameter key = new KeyParameter (keyMaterial);
				ICipherParameters ivAndKey = new ParametersWithIV (key, forwardingInfo.Iv);
				// CBC mode with PKCS7 padding, so DoFinal strips the padding and throws if it is
				// malformed.
				_aesCipher = new PaddedBufferedBlockCipher (new CbcBlockCipher (new AesEngine ()), new Pkcs7Padding ());
				_aesCipher.Init (false, ivAndKey);

				// For type 0 the forwarding state is cleared so that the next stream is not
				// treated as forwarded. Type 2 keeps the sender, IV and key for the next file.
				if (_newForwardedSignature == null) {
					forwardingInfo.ForwardedByKeyRef = null;
					forwardingInfo.Iv = null;
					forwardingInfo.SymmetricKey = null;
				}
				_doneFinal = false;
			} catch (Exception e) {
				throw new ArgumentException (e.Message);
			}
			// Allocated after the try block, where _aesCipher is set. The output size for a full
			// window plus one block covers the largest ProcessBytes or DoFinal result.
			_decryptedBuffer = new byte [_aesCipher.GetOutputSize (_origBuffer.Length) + _aesCipher.GetBlockSize ()];
		}

        private byte[] ReadHeader()
        {
            // The header is a fixed 52 bytes. It is checked for the cookie, a size word of 52,
            // version 3 and encryption type 3, and only types 0 and 2 pass.
            byte[] header = new byte[52];
			ReadByte (header, 0, header.Length);
			int cookie = EncryptionUtil.big_endian_to_int (header, 0);
            if (cookie != -559038737)
            {
                throw new IOException("Encrypted file has incorrect cookie");
            }
            int version = EncryptionUtil.big_endian_to_int (header, 8);
            if (version != 3)
            {
                throw new IOException("Encrypted file has incorrect header version");
            }
            int headerSz = EncryptionUtil.big_endian_to_int (header, 4);
            if (headerSz != header.Length)
            {
                throw new IOException("Encrypted file has incorrect header length");
            }
            int encInfo = EncryptionUtil.big_endian_to_int (header, 12);
            if (encInfo != 3)
            {
                throw new IOException("Encrypted file has incorrect encryption type");
            }
            int type = EncryptionUtil.big_endian_to_int (header, 20);
            switch (type)
            {
                case 0:
                case 2:
                    int extralen = EncryptionUtil.big_endian_to_int (header, 24);
                    // Type 0 allows no extra data; type 2 allows any non-negative length.
                    if (extralen < 0 || type == 0 && extralen != 0)
                    {
						throw new IOException ("Encrypted file has invalid extra field length");
                    }
                    int siglen = EncryptionUtil.big_endian_to_int (header, 28);
                    if (siglen <= 0)
                    {
                        throw new IOException("Encrypted file has invalid signature length");
                    }
                    return header;
            }
            throw new IOException("Encrypted file has unknown type of extra data");
        }

        byte[] ReadDestHeader()
        {
            byte[] header = new byte[24];
            // The first short tells the entry kind: 3338 ends the list, and 2665 starts a 24-byte
            // destination entry.
            ReadByte (header, 0, 4);
            int marker = EncryptionUtil.big_endian_to_short (header, 0);
            if (marker == 3338)
            {
                int symmkeySizeInBytes = EncryptionUtil.big_endian_to_short (header, 2);
                if (symmkeySizeInBytes <= 0 || symmkeySizeInBytes > 32)
                {
                    throw new ArgumentException("Encrypted file has invalid symmetric key size");
                }
                // A 4-byte copy is returned so the caller can tell the terminator from an entry by
                // its length alone.
                byte[] headerBuffer = new byte[4];
                headerBuffer[0] = header[0];
                headerBuffer[1] = header[1];
                headerBuffer[2] = header[2];
                headerBuffer[3] = header[3];
                return headerBuffer;
            }
            else if (marker != 2665)
            {
                throw new ArgumentException("Encrypted file has invalid list of session keys");
            }
            // The remaining 20 bytes hold the encrypted key length at offset 4 and the key ID at 8
            // to 23, after the key version at 2.
            ReadByte (header, 4, 20);
            int symmkeyLen = EncryptionUtil.big_endian_to_int (header, 4);
            if (symmkeyLen < 0)
            {
                throw new ArgumentException("Encrypted file has invalid dest key length");
            }
            return header;
        }

        int ReadByte (byte[] array, int off, int len)
        {
            int read = 0;
            for (int n = len; read < n; ) {
                // Uses base.Read so the raw file bytes are read, not the decrypting override.
                int count = base.Read(array, off, len);
                if (count == 0) {
                    if (read <= 0) {
                        return 0;
                    }
                    // Fewer than len bytes come back only at end of file, and 0 if nothing was
                    // read.
                    return read;
                }
                off += count;
                len -= count;
                read += count;
            }
            return read;
        }

        /* Digital envelope, in big-endian format, consists of:
         *                                                     byte offset
         *      int: version - 1                                        0
         *      int: size of IV bytes                                   8
         *      <size of IV bytes> IV bytes                             12
         *      int: size of encrypted symmetric key bytes              12 + dlen
         *      <size of encrypted symmetric key bytes> +               16 + dlen
         *                      encrypted symmetric key bytes */
        internal static byte[][] DecryptSymmetricKey(byte[] encryptedSymmetricKey, AwPrivateKey privateKey, int symmetricKeySizeInBytes)
        {
            // RSA with PKCS#1 v1.5 padding, using the BouncyCastle form of the private key.
            IAsymmetricBlockCipher rsaCipher = new Pkcs1Encoding(new RsaEngine());
            rsaCipher.Init(false, privateKey.Parametrs);
            var decryptedSymmetricKey = rsaCipher.ProcessBlock(encryptedSymmetricKey, 0, encryptedSymmetricKey.Length);
            if (decryptedSymmetricKey.Length < 16)
            {
                throw new ArgumentException("Not a valid Lorrero digital envelope (too small)");
            }
            int version = EncryptionUtil.big_endian_to_int (decryptedSymmetricKey, 0);
            if (version != 1)
            {
                throw new ArgumentException("Not a valid Lorrero digital envelope (bad version)");
            }
            var encryptionKeyLen = EncryptionUtil.big_endian_to_int (decryptedSymmetricKey, 8);
            if (encryptionKeyLen < 0)
            {
                throw new ArgumentException("Not a valid Lorrero digital envelope (bad word size)");
            }

            // Guarantees that the length word at 12 + IV length is in range.
            if (decryptedSymmetricKey.Length - encryptionKeyLen < 16)
            {
                throw new ArgumentException("Not a valid Lorrero digital envelope (ivLen too large)");
            }

            byte[] encryptionKey = new byte[encryptionKeyLen];
            Array.Copy (decryptedSymmetricKey, 12, encryptionKey, 0, encryptionKeyLen);

            int encryptedSymmetricKeyLen = EncryptionUtil.big_endian_to_int (decryptedSymmetricKey, 12 + encryptionKeyLen);
            // Example: a 64-byte envelope with 16 at offset 8 has its IV at 12 to 27 and the value
            // 32 at offset 28, which fits because 16 + 32 + 16 = 64. With a symmetric key size of
            // 16, only bytes 32 to 47 are copied.
            if (   encryptedSymmetricKeyLen < 0
                || decryptedSymmetricKey.Length != encryptionKeyLen + encryptedSymmetricKeyLen + 16
                || encryptedSymmetricKeyLen < symmetricKeySizeInBytes)
            {
                throw new ArgumentException("Not a valid Lorrero digital envelope (bad keyLen)");
            }
            byte[] symmetricKey = new byte[symmetricKeySizeInBytes];
            Array.Copy(decryptedSymmetricKey, 16 + encryptionKeyLen, symmetricKey, 0, symmetricKeySizeInBytes);
            byte[][] encryptionKeyAndSymmetricKey = new byte[2][];
            // Element 0 is the IV and element 1 the truncated session key, the order the
            // constructor expects.
            encryptionKeyAndSymmetricKey[0] = encryptionKey;
            encryptionKeyAndSymmetricKey[1] = symmetricKey;
            return encryptionKeyAndSymmetricKey;
        }

        public override int Read(byte[] array, int off, int len)
        {
            while (true)
            {
                // Pending plaintext is handed out first, at most len bytes per call.
                if (_numDecryptedBytes > 0)
                {
					int n = Math.Min (len, _numDecryptedBytes);
                    Array.Copy(_decryptedBuffer, _numUsedBytes, array, off, n);
                    _numUsedBytes += n;
                    _numDecryptedBytes -= n;
                    return n;
                }
                // The buffer is empty, so the next decryption output starts at offset 0.
                _numUsedBytes = 0;
                if (_doneVerify)
                {
                    return 0;
                }
                if (_doneFinal)
                {
                    try
                    {
                        // A bad footer or signature is thrown here, on the call after all
                        // plaintext was returned, instead of reporting end of stream.
                        Verify();
                    }
                    catch (IOException e)
                    {
						Console.WriteLine (e.ToString());
						Console.Write (e.StackTrace);
						throw;
                    }
                    _doneVerify = true;
                    return 0;
                }

            	int numOfBytesRead = 0;
	            try
	            {
		            // New ciphertext is appended after the reserved tail from the previous round.
		            numOfBytesRead = base.Read(_origBuffer, _numOrigBytes, _origBuffer.Length - _numOrigBytes);
	            }
	            catch (IOException e)
	            {
					Console.WriteLine(e.ToString());
					Console.Write(e.StackTrace);
					throw;
	            }
				if (numOfBytesRead <= 0) {
                    // At end of file only the held-back cipher block remains; DoFinal flushes it
                    // and strips the padding.
                    _numDecryptedBytes = _aesCipher.DoFinal (_decryptedBuffer, 0);
                    _doneFinal = true;
                } else {
					_numOrigBytes += numOfBytesRead;
					// Everything except the last _signatureLength + 8 bytes is decrypted; the
					// cipher may hold back bytes, so this can return 0 and the loop repeats.
					_numDecryptedBytes = _aesCipher.ProcessBytes (_origBuffer, 0, _numOrigBytes - _signatureLength - 8, _decryptedBuffer, 0);
                    // save signature and signatureLen
					for (int i = 0; i < _signatureLength + 8; i++) {
						_origBuffer [i] = _origBuffer [(_numOrigBytes - _signatureLength - 8) + i];
					}
					_numOrigBytes = _signatureLength + 8;
                }
                if (_numDecryptedBytes > 0)
                {
                    try
                    {
                        // The signature covers the plaintext, so every decrypted byte is added in
                        // stream order.
                        _signatureVerifier.BlockUpdate (_decryptedBuffer, 0, _numDecryptedBytes);
                    }
                    catch (Org.BouncyCastle.Security.SignatureException e)
                    {
                        throw new Org.BouncyCastle.Security.SignatureException(e.Message);
                    }
                }
            }
        }

        void Verify()
        {
            try
            {
                // The footer starts with the same cookie as the header; its bytes 4 to 7 are
                // skipped, and the signature follows from offset 8.
                int footercookie = EncryptionUtil.big_endian_to_int (_origBuffer, 0);
                if (footercookie != -559038737)
                {
                    throw new IOException("Encrypted file has invalid footer cookie");
                }
                byte[] signature = new byte[_signatureLength];
                Array.Copy (_origBuffer, 8, signature, 0, _signatureLength);
                // When a previous type-2 file supplied a signature, this file's signature must
                // equal it byte for byte.
                if (_forwardingInfo.ForwardedSignature != null && !_forwardingInfo.ForwardedSignature.SequenceEqual(signature))
                {
                    throw new ArgumentException("Signature doesn't match the forwarded one");
                }
                if (!_signatureVerifier.VerifySignature(signature))
                {
                    throw new ArgumentException("Bad signature");
                }
                // Hands this file's extra data, or null for type 0, to the next stream as its
                // expected signature.
                _forwardingInfo.ForwardedSignature = _newForwardedSignature;
            }
            catch (Org.BouncyCastle.Security.SignatureException e)
            {
                throw new Org.BouncyCastle.Security.SignatureException(e.Message);
            }
        }
    }
}
