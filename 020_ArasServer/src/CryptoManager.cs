/*
 * Recovers text that was RSA-encrypted with a private key by applying the matching public key from
 * CryptoKey.Provider. GetCryptoManager caches one instance per id in a static concurrent
 * dictionary, and each instance holds the public key XML. DecryptWithPublicKey first checks that
 * the loaded cryptokey.dll has this assembly's version. It then splits the input on "|",
 * Base64-decodes each chunk, applies the public exponent in PublicDecryption and joins the UTF-8
 * texts.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Numerics;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;

using Aras.Cryptokey;
using Aras.VisualBasic.CompilerServices;

#pragma warning disable 1591

/// <summary>
/// INPLEMENTATION OF PUBLIC DECRYPTION WITH CUT PADDING
/// </summary>
internal class CryptoManager
{
    private static readonly ConcurrentDictionary<string, CryptoManager> ConcurrentDictionary = new ConcurrentDictionary<string, CryptoManager>();
    private readonly string _rsaXmlString;

    public static CryptoManager GetCryptoManager()
    {
      return GetCryptoManager(string.Empty);
    }

    /// <summary>
    /// When two threads miss at the same time, the one whose TryAdd fails drops its own instance
    /// and reads the stored one, so all callers of an id share one instance. The key read here does
    /// not depend on id.
    /// </summary>
    public static CryptoManager GetCryptoManager(string id)
    {
      CryptoManager instance;

      if (!ConcurrentDictionary.TryGetValue(id, out instance))
      {
        var rsaXmlString = CryptoKey.Provider.RsaPublicKeyXmlString;
        instance = new CryptoManager(rsaXmlString);
        if (!ConcurrentDictionary.TryAdd(id, instance))
        {
          ConcurrentDictionary.TryGetValue(id, out instance);
        }
      }

      return instance;
    }

    private CryptoManager(string rsaXmlString)
    {
      _rsaXmlString = rsaXmlString;
    }

    internal string DecryptWithPublicKey(string encryptedData)
    {
      if (string.IsNullOrEmpty(encryptedData))
      {
        throw new ArgumentNullException("encryptedData");
      }

      EnsureCorrectVersionOfCryptoKeyAssembly();

      // Empty chunks, such as one after a trailing "|", are dropped; the RSA provider is disposed
      // even when a chunk fails.
      var tblEncryptsring = encryptedData.Split(new[] { "|" }, StringSplitOptions.RemoveEmptyEntries);
      var sb = new StringBuilder();
      var rsa = new RSACryptoServiceProvider();
      try
      {
        rsa.FromXmlString(_rsaXmlString);
        foreach (var strEncrypt in tblEncryptsring)
        {
          var encText = Convert.FromBase64String(strEncrypt);
          encText = PublicDecryption(rsa, encText);
          var deText = Encoding.UTF8.GetString(encText);
          sb.Append(deText);
        }
      }
      finally
      {
        if (rsa != null)
        {
          rsa.Dispose();
        }
      }

      return sb.ToString();
    }

    /// <summary>
    /// Finds cryptokey.dll among the loaded assemblies by case-insensitive module name, and throws
    /// if it is absent or its version differs from this assembly's.
    /// </summary>
    private static void EnsureCorrectVersionOfCryptoKeyAssembly()
    {
      var loadedAssemblies = AppDomain.CurrentDomain.GetAssemblies();
      Version version = null;
      var cryptokeyname = "cryptokey.dll".ToLowerInvariant();
      foreach (var loadedAssembly in loadedAssemblies)
      {
        if (Operators.CompareString(loadedAssembly.ManifestModule.Name.ToLowerInvariant(), cryptokeyname, false) == 0)
        {
          version = loadedAssembly.GetName().Version;
          break;
        }
      }

      if (version == null)
      {
        throw new InvalidOperationException("Cannot find loaded assembly=" + cryptokeyname);
      }

      var cryptoManagerAssemblyVersion = Assembly.GetExecutingAssembly().GetName().Version;
      if (version != cryptoManagerAssemblyVersion)
      {
        var exeptionMessage = string.Format(
          CultureInfo.InvariantCulture,
          "{0} version ({1}) does not match with the application version ({2})",
          cryptokeyname,
          version,
          cryptoManagerAssemblyVersion);
        throw new InvalidOperationException(exeptionMessage);
      }
    }

    /// <summary>
    /// Raw modular exponentiation c^e mod n with the public exponent. The input bytes are read as a
    /// little-endian signed BigInteger as given. The final byte of the result's little-endian bytes
    /// is dropped, RemovePadding removes four more from the end, and reversing returns the bytes in
    /// big-endian order.
    /// </summary>
    private static byte[] PublicDecryption(RSA rsa, byte[] cipherData)
    {
      if (cipherData == null)
      {
        throw new ArgumentNullException("cipherData");
      }

      var bigInt = new BigInteger(cipherData);
      var rsaParams = rsa.ExportParameters(false);
      var exponent = GetBig(rsaParams.Exponent);
      var modul = GetBig(rsaParams.Modulus);
      var calc = BigInteger.ModPow(bigInt, exponent, modul);
      var rebuild = calc.ToByteArray();
      var r2 = new byte[rebuild.Length - 1];
      Array.Copy(rebuild, r2, r2.Length);
      r2 = RemovePadding(r2);
      Array.Reverse(r2);
      return r2;
    }

    /// <summary>
    /// RSAParameters values are big-endian and unsigned; reversing makes them little-endian, and
    /// the appended zero byte keeps the number positive for BigInteger.
    /// </summary>
    private static BigInteger GetBig(byte[] data)
    {
      var data2 = (byte[])data.Clone();
      Array.Reverse(data2);
      var data3 = new byte[data2.Length + 1];
      Array.Copy(data2, data3, data2.Length);
      return new BigInteger(data3);
    }

    private static byte[] RemovePadding(byte[] data)
    {
      var r = new byte[data.Length - 4];
      Array.Copy(data, r, r.Length);
      return r;
    }
}
