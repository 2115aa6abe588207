/*
 * Static helpers shared by the key and file parsers. They convert big- and little-endian integers,
 * size AES keys, and read and write 16-byte key-ID fields padded with zero bytes.
 */
using System;

namespace Aras.Server.FileExchange.SelvaTia
{
    class EncryptionUtil
    {
        private EncryptionUtil()
        {

        }

        /// <summary>
        /// Picks an AES key size from length. A length of 32 or more gives 32 bytes, and 16 to 31
        /// gives 16 bytes taken from the front. A length of 1 to 15 gives 16 bytes made by
        /// repeating the given bytes; for example, length 5 fills positions 5 to 15 with bytes 0 to
        /// 4 in turn.
        /// </summary>
        public static byte[] create_aes_key (byte[] keyBytes, int offset, int length) {
            if (length <= 0) {
                throw new ArgumentException ("length must be positive");
            }
            if (length >= 32) {
                length = 32;
            } else if (length >= 16) {
                length = 16;
            }

            byte[] result = new byte[length < 32 ? 16 : 32];

            Array.Copy(keyBytes, offset, result, 0, length);
            for (int i = length; i < 16; ++i) {
                result [i] = result [i - length];
            }

            return result;

        }

        /// <summary>
        /// Most significant byte first; for example, 00 00 01 02 gives 258.
        /// </summary>
        public static int big_endian_to_int (byte[] bytes, int offset) {
            int result = 0;
            for (int i = 0; i < 4; ++i) {
                int b = bytes [offset+i];
                if (b < 0) {
                    b += 256;
                }
				result = result * 256 + b;
            }
            return result;
        }

        public static short big_endian_to_short (byte[] bytes, int offset) {
            short result = 0;
            for (int i = 0; i < 2; ++i) {
                int b = bytes [offset+i];
                if (b < 0) {
                    b += 256;
                }
                // The cast wraps, so a first byte of 0x80 or above gives a negative value.
                result = (short)(result * 256 + b);
            }
            return result;
        }

        public static int little_endian_to_int(byte[] bytes, int offset)
        {
            int result = 0;
            for (int i = 0; i < 4; ++i)
			{
				// Reads from the highest offset down, so 02 01 00 00 gives 258.
				int b = bytes [offset + 3 - i];
                if (b < 0) {
                    b += 256;
                }
				result = result * 256 + b;
            }
            return result;
        }

        public static short little_endian_to_short (byte[] bytes, int offset) {
            short result = 0;
            for (int i = 0; i < 2; ++i)
            {
                int b = bytes [offset + 1 - i];
                if (b < 0) {
                    b += 256;
                }
				result = (short)(result * 256 + b);
            }
            return result;
        }

        public static void int_to_big_endian(int num, byte[] bytes, int offset)
		{
            for (int i = 0; i < 4; ++i)
			{
				// Writes the lowest byte at offset + 3 and then shifts, so 258 becomes 00 00 01
				// 02.
				bytes [offset + 3 - i] = (byte)(num);
				num >>= 8;
            }
        }

        public static void short_to_big_endian (short num, byte[] bytes, int offset)
        {
            for (int i = 0; i < 2; ++i)
            {
                bytes [offset + 1 - i] = (byte)(num);
                num >>= 8;
            }
        }

        public static string get_key_id(byte[] bytes, int offset)
        {
            int i = 0;
            // Stops at the first zero byte or after 16 bytes, so a full 16-byte ID has no
            // terminator.
            while (i < 16 && bytes[i + offset]!=0)
            {
                i++;
            }
            return StringHelperClass.NewString(bytes, offset, i);
        }

        /// <exception cref="ArgumentException"/>
        public static void put_key_id(string keyId, byte[] bytes, int offset)
        {
            byte[] keyIdBytes = StringHelperClass.GetBytes(keyId);
            if (keyIdBytes.Length > 16) {
                throw new ArgumentException ("Key ID is too long (" + keyId + ")");
            }
            Array.Copy (keyIdBytes, 0, bytes, offset, keyId.Length);
            // Pads the rest of the 16-byte field with zeros so that get_key_id stops where the ID
            // ends.
            for (int i = keyId.Length; i < 16; ++i) {
                bytes [offset + i] = 0;
            }
        }
    }
}
