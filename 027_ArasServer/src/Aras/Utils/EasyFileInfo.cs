/*
 * Reads a file's size, or computes an MD5 digest of its contents and returns it as uppercase
 * hexadecimal text. Both methods resolve the path to a full path first. If no file exists there,
 * they throw ArgumentException with the parameter name fileName.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace Aras.Utils {
	public static class EasyFileInfo {

		/// <summary>Gets the md5 hash of the file.</summary>
		/// <param name="fileName">Name of the file.</param>
		/// <returns>Returns the file's md5 hash</returns>
		public static string GetFileChecksum(string fileName) {
			var fileInfo = new FileInfo(fileName);
			if (!File.Exists(fileInfo.FullName))
				throw new ArgumentException("The specified file doesn't exist.", "fileName");
			if (Directory.Exists(fileInfo.FullName))
				throw new ArgumentException("The specified path is a directory and not a file.", "fileName");
			using (var md5 = MD5.Create()) {
				byte[] hash;
				FileStream fs = null;
				try {
					fs = new FileStream(fileInfo.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
					using (var bs = new BufferedStream(fs, 32768)) {
						// The BufferedStream now owns the FileStream and closes it when disposed.
						// Clearing fs stops the finally block from closing it a second time, while
						// it is still closed there if the BufferedStream constructor throws.
						fs = null;//prevent double dispose
						hash = md5.ComputeHash(bs);
					}
				} finally {
					if (fs != null)
						fs.Close();
				}
				var sb = new System.Text.StringBuilder(hash.Length);
				for (int i = 0; i < hash.Length; i++) {
					// Each byte becomes two characters, high nibble first, with values 10 to 15
					// written as A to F. For example 0x3C yields "3C", so a 16-byte MD5 digest
					// gives 32 characters.
					byte nextByte = (byte)((hash[i] & 0xF0) >> 4);
					byte nextByte2 = (byte)(hash[i] & 0x0F);
					if (nextByte < 10) sb.Append((char)('0' + nextByte));
					else sb.Append((char)('A' + (nextByte - 10)));
					if (nextByte2 < 10) sb.Append((char)('0' + nextByte2));
					else sb.Append((char)('A' + (nextByte2 - 10)));
				}
				return sb.ToString();
			}
		}
		public static long GetFileSize(string fileName) {
			var fileInfo = new FileInfo(fileName);
			if (!File.Exists(fileInfo.FullName))
				throw new ArgumentException("The spcecified file doesn't exist.", "fileName");
			if (Directory.Exists(fileInfo.FullName))
				throw new ArgumentException("The specified path is a directory and not a file.", "fileName");
			return fileInfo.Length;
		}
	}
}
