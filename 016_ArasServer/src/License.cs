/*
 * Checks license keys by rebuilding the expected key from license fields and a MAC address,
 * hashing it with MD5, and comparing the hash with the supplied key. Validate(LicenseArgs, ...)
 * tries each local MAC address in turn, or a fixed placeholder for Verified licenses, and keeps
 * the matching address in LicenseMacAddress. Add-on licenses go through the XML overload. It
 * checks the key against each address and returns a rebuilt element whose license_key holds the
 * MD5 of a success or failure marker. Addresses come from the replaceable systemInfo field, and
 * every key passes through CalcMd5.
 */
#define CODE_ANALYSIS

using System;
using System.Text;
using System.Security.Cryptography;
using System.Net.NetworkInformation;
using System.Globalization;
using System.Collections.Specialized;
using System.Diagnostics.CodeAnalysis;
using Aras.Server.CoreCS;
using System.Xml;

namespace Aras.Server
{
    public static class License
    {
        #region Const
        public const string ArasCorpIssuer = "Aras Corp";
        public const string BatchLoader = "BatchLoader";
        #endregion

        #region Fields
        private const string emptyParamValue = "dne";

        /// <summary>
        /// This field is internal and not readonly, so the address source can be replaced.
        /// GetMacAddresses reads it on every call.
        /// </summary>
        internal static ISystemInfo systemInfo = new SystemInfo();
        #endregion

        #region Properties

        /// <summary>
        /// Only a successful MAC-loop match in Validate(LicenseArgs, ...) sets this. It is static
        /// and never cleared, so it keeps the last match across calls.
        /// </summary>
        [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal static string LicenseMacAddress { get; private set; }
        #endregion

        #region Methods

        [SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")]
        public static StringCollection GetMacAddresses()
        {
            return systemInfo.GetMacAddresses();
        }

        /// <summary>
        /// The arguments object is changed in place. MacAddress is overwritten, and
        /// GenerateLicenseKey may also replace LicenseType, Count, ExpirationDate and CompanyName.
        /// </summary>
        public static bool Validate(LicenseArgs licenseArguments, string keyToCheck)
        {
            if (licenseArguments == null)
            {
                throw new ArgumentNullException("licenseArguments");
            }

            // This check is ordinal and case-sensitive, unlike the case-insensitive one in
            // GenerateLicenseKey. A type written "verified" therefore takes the MAC loop, where
            // GenerateLicenseKey still swaps each address for the placeholder.
            if (!string.IsNullOrEmpty(licenseArguments.LicenseType) && licenseArguments.LicenseType.Equals("Verified", StringComparison.Ordinal))
            {
                licenseArguments.MacAddress = emptyParamValue;
                
                if (GenerateLicenseKey(licenseArguments) == keyToCheck)
                {
                    return true;
                }
            }
            else
            {
                // If no addresses are found, the loop never runs and the method returns false.
                var availableMacAddresses = GetMacAddresses();
                foreach (string macAddress in availableMacAddresses)
                {
                    licenseArguments.MacAddress = macAddress;
                    if (GenerateLicenseKey(licenseArguments) == keyToCheck)
                    {
                        LicenseMacAddress = macAddress;
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Builds an add-on XML element from the three values and returns the rebuilt element from
        /// Validate(string). It returns an empty string if the version or key is empty.
        /// </summary>
        public static string ValidateAddOn(string keyToCheck, string tool, string version)
        {
            return Validate(
                "<add-on name='" + tool + "' issuer='" + ArasCorpIssuer + "'>" + "<version>" + version + "</version>" + "<license_key>" + keyToCheck + "</license_key>" + "</add-on>");
        }

        [SuppressMessage("Aras.Rules", "ArasRule2:DoNotCreateXmlDocument")]
        public static string Validate(string license)
        {
            // The returned license_key is the MD5 of either this marker or the name/version
            // marker, so callers compare hashes rather than raw text.
            const string InvalidLicenceKeyText = "__invalid_license_key__";
            var isValidLicenceKeyText = InvalidLicenceKeyText;

            var xLicense = new XmlDocument();
            // A null resolver keeps LoadXml from fetching external resources such as DTDs.
            xLicense.XmlResolver = null;
            xLicense.LoadXml(license);

            var xDocEl = xLicense.DocumentElement;
            var xLicenseKey = xDocEl.SelectSingleNode("license_key");
            var xVersion = xDocEl.SelectSingleNode("version");

            // If a child element is missing, or its text is empty, the method returns an empty
            // string before any address is tried.
            if (xLicenseKey == null || xVersion == null)
            {
                return string.Empty;
            }

            var name = xDocEl.GetAttribute("name");
            var addOnVersion = xVersion.InnerText;
            var licenseKey = xLicenseKey.InnerText;

            if (string.IsNullOrEmpty(addOnVersion) || string.IsNullOrEmpty(licenseKey))
            {
                return string.Empty;
            }

            var availableMacAddresses = GetMacAddresses();

            foreach (string macAddress in availableMacAddresses)
            {
                if (GenerateLicenseKeyForTool(macAddress, name, addOnVersion) == licenseKey)
                {
                    // The loop stops at the first address whose tool key matches. For example,
                    // name BatchLoader with version 11.0 yields a marker built from those two
                    // values.
                    isValidLicenceKeyText = string.Format(CultureInfo.InvariantCulture, "__Aras_Corp_{0}_{1}__", name, addOnVersion);
                    break;
                }
            }

            // RemoveAll drops the root's attributes and children. Name and version are then
            // re-added from the copies read earlier, and the caller's key is replaced by the
            // hashed marker.
            xDocEl.RemoveAll();
            {
                var navigator = xDocEl.CreateNavigator();
                navigator.CreateAttribute(string.Empty, "issuer", string.Empty, ArasCorpIssuer);
                navigator.CreateAttribute(string.Empty, "name", string.Empty, name);
                navigator.AppendChildElement(string.Empty, "license_key", string.Empty, CalcMd5(isValidLicenceKeyText));
                navigator.AppendChildElement(string.Empty, "version", string.Empty, addOnVersion);
                return xDocEl.OuterXml;
            }
        }

        internal static string GenerateLicenseKey(LicenseArgs licenseArguments)
        {
            // Count must be set for every license type, even though Unlimited and Verified
            // overwrite it below.
            if (licenseArguments.Count == null)
            {
                throw new ArgumentNullException(licenseArguments.Count, "license count");
            }

            if (string.IsNullOrEmpty(licenseArguments.LicenseType))
            {
                licenseArguments.LicenseType = "Unlimited";
            }
            // Named licenses are rejected with NotSupportedException.
            if (string.Equals("Named", licenseArguments.LicenseType, StringComparison.OrdinalIgnoreCase))
            {
                throw new NotSupportedException(licenseArguments.LicenseType);
            }

            // Unlimited and Verified fix these fields so they cannot change the key. Any other
            // type keeps the caller's Count, ExpirationDate and CompanyName.
            if (string.Equals(licenseArguments.LicenseType, "Unlimited", StringComparison.OrdinalIgnoreCase))
            {
                licenseArguments.Count = "Unlimited";
                licenseArguments.ExpirationDate = emptyParamValue;
                licenseArguments.CompanyName = string.Empty;
            }
            else if (string.Equals(licenseArguments.LicenseType, "Verified", StringComparison.OrdinalIgnoreCase))
            {
                licenseArguments.Count = "Unlimited";
                licenseArguments.ExpirationDate = emptyParamValue;
                licenseArguments.MacAddress = emptyParamValue;
            }

            // The fields are joined by newlines in a fixed order. Hyphens and spaces are stripped
            // from the address and spaces from Count, so 00-1A-2B-3C-4D-5E and 001A2B3C4D5E give
            // the same key. MacAddress and Count must be non-null at this point.
            var licenseKey = string.Format(
                CultureInfo.InvariantCulture,
                "{0}\n{1}\n{2}\n{3}\n{4}\n{5}",
                licenseArguments.Version.ToString(CultureInfo.InvariantCulture),
                licenseArguments.MacAddress.Replace("-", "").Replace(" ", ""),
                licenseArguments.ExpirationDate,
                licenseArguments.CompanyName,
                licenseArguments.Count.Replace(" ", ""),
                licenseArguments.Salt);

            return CalcMd5(licenseKey);
        }

        internal static string GenerateLicenseKeyForTool(string macAddress, string tool, string version)
        {
            // Dots are removed from the version, so 11.0 and 110 hash alike. The address is used
            // as given, and the count is always Unlimited.
            string licenseKey = string.Format(
                CultureInfo.InvariantCulture,
                "{0}\n{1}\nUnlimited", version.Replace(".", ""), macAddress);

            // Only the exact, case-sensitive BatchLoader name gets its own suffix. Every other
            // tool shares one suffix, so their keys coincide for the same version and address.
            switch (tool)
            {
                case BatchLoader:
                    licenseKey += "\nArasTools.BatchLoader";
                    break;

                default:
                    licenseKey += "\nArasTools.None";
                    break;
            }

            return CalcMd5(licenseKey);
        }

        /// <summary>
        /// Returns the 32-character lowercase hex MD5 of the text's ASCII bytes. Characters outside
        /// ASCII become '?' before hashing.
        /// </summary>
        internal static string CalcMd5(string text)
        {
            using (MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider())
            {
                ASCIIEncoding ae = new ASCIIEncoding();
                byte[] bytes = ae.GetBytes(text);
                byte[] hash = md5.ComputeHash(bytes);

                text = "";
                for (short i = 0; i <= hash.GetUpperBound(0); i++)
                {
                    CultureInfo ic = System.Globalization.CultureInfo.InvariantCulture;
                    string byte_x = hash[i].ToString("x2", ic);
                    text += byte_x;
                }

                return text;
            }
        }

        #endregion
    }

    /// <summary>
    /// These are mutable inputs to GenerateLicenseKey, which rewrites several of them depending on
    /// LicenseType.
    /// </summary>
    public class LicenseArgs
    {

        #region Properties
        public string LicenseType { get; set; }
        public string CompanyName { get; set; }
        public string ExpirationDate { get; set; }
        public string MacAddress { get; set; }
        public string Count { get; set; }
        public string Salt { get; set; }
        public int Version { get; set; }

        #endregion
    }
}
