/*
 * Loads X509 certificates either from a file or from a certificate store. The file overload with a
 * password first tries the machine key set and falls back to the user key set, and only returns a
 * certificate whose private key loaded. The store overload demands exactly one match and throws a
 * CryptographicException with the search criteria otherwise.
 */
using System;
using System.Security.Cryptography.X509Certificates;

namespace Aras.Net.Cryptography
{
	internal static class Certificate
	{
		internal static X509Certificate2 Load(string path)
		{
			return new X509Certificate2(path);
		}

		internal static X509Certificate2 Load(string path, string password)
		{
			try
			{
				// Any CryptographicException here, including the missing-private-key one thrown by
				// the private overload, leads to a second try with the user key set.
				return Load(path, password, X509KeyStorageFlags.MachineKeySet);
			}
			catch (System.Security.Cryptography.CryptographicException)
			{
				return Load(path, password, X509KeyStorageFlags.UserKeySet);
			}
		}

		internal static X509Certificate2 Load(StoreName storeName, StoreLocation storeLocation, X509FindType findType, string findValue, bool validOnly)
		{
			if (findType == X509FindType.FindByThumbprint)
			{
				// Separators are stripped from thumbprints, so "AB:CD-EF" is searched as "ABCDEF".
				findValue = string.Concat(findValue.Split(':', '-'));
			}
			using (System.Security.Cryptography.X509Certificates.X509Store x509Store = new System.Security.Cryptography.X509Certificates.X509Store(storeName, storeLocation))
			{
				x509Store.Open(OpenFlags.ReadOnly);
				X509Certificate2Collection collection = x509Store.Certificates.Find(findType, findValue, validOnly);
				if (collection.Count == 0)
				{
					if (validOnly)
					{
						// Repeating the search without the validity filter throws the "cannot be
						// found" error when nothing matches at all; if it returns, a certificate
						// exists but is invalid, and the next line reports that.
						Load(storeName, storeLocation, findType, findValue, false);
						throw new System.Security.Cryptography.CryptographicException(string.Format("Certificate is found using provided criteria ({0}=\"{1}\") but it is not valid and cannot be used according to the param validOnly={2}", findType, findValue, validOnly));
					}
					else
					{
						throw new System.Security.Cryptography.CryptographicException(string.Format("Certificate cannot be found using provided criteria ({0}=\"{1}\") or access to the certificate is denied", findType, findValue));
					}
				}
				else if (collection.Count > 1)
				{
					throw new System.Security.Cryptography.CryptographicException(string.Format("{0} certificates are found using provided criteria ({1}=\"{2}\"). There should be only one certificate.", collection.Count, findType, findValue));
				}
				else
				{
					return collection[0];
				}
			}
		}

		private static X509Certificate2 Load(string path, string password, X509KeyStorageFlags flags)
		{
			try
			{
				X509Certificate2 cert = new X509Certificate2(path, password, flags);
				// A certificate without a private key is rejected here, so callers can rely on one
				// being present.
				if (cert.PrivateKey == null)
				{
					throw new System.Security.Cryptography.CryptographicException("Private key loading failed");
				}
				return cert;
			}
			catch (System.Security.Cryptography.CryptographicException)
			{
				throw;
			}
		}
	}
}
