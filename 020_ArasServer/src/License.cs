/*
 * Checks license keys by recomputing them and comparing strings. A key is the lowercase hex MD5 of
 * license fields joined by newlines, one of which is an address returned by systemInfo.
 * Validate(LicenseArgs) covers the main license: the "Verified" type is checked once with a
 * placeholder address, and any other type is tried against each host address, with the match
 * recorded in LicenseMacAddress. Validate(string) and ValidateAddOn check add-on tool keys and
 * return rebuilt XML whose key is a hash of a result marker. GenerateLicenseKey writes its
 * defaults back into the LicenseArgs it receives.
 */
using System;
using System.Collections.Specialized;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using System.Xml.XPath;
using System.Diagnostics.CodeAnalysis;
using Aras.Server.Core;

namespace Aras.Server
{
    public static class License
    {
        /// <summary>
        /// Written as the issuer attribute of the XML that Validate(string) rebuilds.
        /// </summary>
        public const string ArasCorpIssuer = "Aras Corp";
        
        [SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate" )]
        public static StringCollection GetMacAddresses()
        {
            return systemInfo.GetMacAddresses();
        }

        [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal static string LicenseMacAddress {
            get;
            private set;
        }

        /// <summary>
        /// Sets licenseArguments.MacAddress to each address it tries, so after a failure the object
        /// holds the last address tried. With an empty address list, every non-Verified check
        /// returns false.
        /// </summary>
        public static bool Validate(LicenseArgs licenseArguments, string keyToCheck)
        {
            if (licenseArguments == null)
            {
                throw new ArgumentNullException("licenseArguments");
            }

            // Compared ordinally here, so only the exact casing "Verified" takes this one-pass
            // path.
            if (!string.IsNullOrEmpty(licenseArguments.LicenseType) && licenseArguments.LicenseType.Equals("Verified", StringComparison.Ordinal))
            {
                licenseArguments.MacAddress = emptyParamValue;
                return (GenerateLicenseKey(licenseArguments) == keyToCheck);
            }

            StringCollection macAddresses = GetMacAddresses();
            foreach (string macAddr in macAddresses)
            {
                licenseArguments.MacAddress = macAddr;
                string keyString = GenerateLicenseKey(licenseArguments);
                if (keyString == keyToCheck)
                {
                    LicenseMacAddress = macAddr;
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Wraps the inputs in an add-on element and returns what Validate(string) returns: an
        /// empty string, or the rebuilt XML.
        /// </summary>
        public static string ValidateAddOn(string keyToCheck, string tool, string version)
        {
            string license = "<add-on name='" + tool + "' issuer='Aras Corp'><version>" + version + "</version><license_key>" + keyToCheck + "</license_key></add-on>";
            return Validate(license);
        }

        [SuppressMessage("Microsoft.Naming", "CA2204:Literals should be spelled correctly", MessageId = "invalidlicensekey")]
        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId = "Aras.Server.License.CalcMd5(System.String)")]
        [SuppressMessage("Microsoft.Naming", "CA2204:Literals should be spelled correctly", MessageId = "ArasCorp")]
        [SuppressMessage("Aras.Rules", "ArasRule2:DoNotCreateXmlDocument")]
        public static string Validate(string license)
        {
            string validatedLicenseKey = "__invalid_license_key__";

            XmlDocument licenseDom = new XmlDocument();
            licenseDom.LoadXml(license);
            XmlElement licenseElem = licenseDom.DocumentElement;
            XmlNode keyFromLicense = licenseElem.SelectSingleNode("license_key");
            XmlNode verFromLicense = licenseElem.SelectSingleNode("version");
            if (keyFromLicense == null || verFromLicense == null)
            {
                return string.Empty;
            }

            string pname1 = licenseElem.GetAttribute("name");
            string ver = verFromLicense.InnerText;
            string lkey1 = keyFromLicense.InnerText;
            if (string.IsNullOrEmpty(ver) || string.IsNullOrEmpty(lkey1))
            {
                return string.Empty;
            }

            StringCollection macAddresses = GetMacAddresses();
            foreach (string macAddr in macAddresses)
            {
                if (GenerateLicenseKeyForTool(macAddr, pname1, ver) == lkey1)
                {
                    validatedLicenseKey = string.Format(CultureInfo.InvariantCulture,
                                                        "__Aras_Corp_{0}_{1}__", pname1, ver);
                    break;
                }
            }

            // RemoveAll also drops any other attributes or children, so the result holds only
            // issuer, name, license_key and version.
            licenseElem.RemoveAll();
            XPathNavigator licenseNavigator = licenseElem.CreateNavigator();
            licenseNavigator.CreateAttribute("", "issuer", "", ArasCorpIssuer);
            licenseNavigator.CreateAttribute("", "name", "", pname1);
            licenseNavigator.AppendChildElement("", "license_key", "", CalcMd5(validatedLicenseKey));
            licenseNavigator.AppendChildElement("", "version", "", ver);

            return licenseElem.OuterXml;
        }

        /// <summary>
        /// Mutates the arguments. A null Count throws; an empty type becomes "Unlimited"; "Named"
        /// throws NotSupportedException. Unlimited fixes Count and ExpirationDate and clears
        /// CompanyName. Verified fixes Count, ExpirationDate and MacAddress. Any other type keeps
        /// its values. The six fields are then joined by newlines and hashed. MacAddress must be
        /// non-null here, or Replace throws.
        /// </summary>
        internal static string GenerateLicenseKey(LicenseArgs licenseArguments)
        {
            if (licenseArguments.Count == null)
            {
                throw new ArgumentNullException(licenseArguments.Count, "license count");
            }
            if (string.IsNullOrEmpty(licenseArguments.LicenseType))
            {
                licenseArguments.LicenseType = "Unlimited";
            }

            if (string.Equals("Named", licenseArguments.LicenseType, StringComparison.OrdinalIgnoreCase))
            {
                throw new NotSupportedException(licenseArguments.LicenseType);
            }
            else if (string.Equals(licenseArguments.LicenseType, "Unlimited", StringComparison.OrdinalIgnoreCase))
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

            // The address loses dashes and spaces ("00-1A 2B" becomes "001A2B"), and Count loses
            // spaces, so differently formatted inputs produce the same key.
            string temp = string.Format(
                CultureInfo.InvariantCulture,
                "{0}\n{1}\n{2}\n{3}\n{4}\n{5}", 
                licenseArguments.Version.ToString(CultureInfo.InvariantCulture), 
                licenseArguments.MacAddress.Replace("-", "").Replace(" ", ""), 
                licenseArguments.ExpirationDate, 
                licenseArguments.CompanyName,
                licenseArguments.Count.Replace(" ", ""),
                licenseArguments.Salt);

            return CalcMd5(temp);
        }
        
        public const string BatchLoader = "BatchLoader";
        /// <summary>
        /// Placeholder put in fields that must not vary in a key.
        /// </summary>
        private const string emptyParamValue = "dne";
        
        [SuppressMessage("Microsoft.Naming", "CA2204:Literals should be spelled correctly", MessageId = "BatchLoader"), SuppressMessage("Microsoft.Naming", "CA2204:Literals should be spelled correctly", MessageId = "ArasTools")]
        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId = "Aras.Server.License.CalcMd5(System.String)")]
        internal static string GenerateLicenseKeyForTool(string macAddress, string tool, string version)
        {
            string temp = string.Format(
                CultureInfo.InvariantCulture, 
                "{0}\n{1}\nUnlimited",
                version.Replace(".", ""),
                macAddress
                );

            switch (tool) {
                case BatchLoader:
                    temp += "\nArasTools." + BatchLoader;
                    break;
                default:
                    temp += "\nArasTools.None";
                    break;
            }

            return CalcMd5(temp);
        }

        /// <summary>
        /// ASCII encoding turns any non-ASCII character into '?'. Each of the 16 hash bytes becomes
        /// two lowercase hex digits, giving a 32-character string.
        /// </summary>
        internal static string CalcMd5(string text)
        {
            string res;

            using (MD5CryptoServiceProvider cryptoTransform = new MD5CryptoServiceProvider())
            {
                ASCIIEncoding enc = new ASCIIEncoding();
                byte[] data = enc.GetBytes(text);
                byte[] result;

                result = cryptoTransform.ComputeHash(data);

                text = "";
                for (short i = 0; i <= result.GetUpperBound(0); i += 1)
                {
                    string strTemp = result[i].ToString("x2", CultureInfo.InvariantCulture);
                    text += strTemp;
                }

                res = text;
            }

            return res;
        }

        /// <summary>
        /// Static and shared by all callers; it is the only source of host addresses here.
        /// </summary>
        internal static ISystemInfo systemInfo = new SystemInfo();
    }

    public class LicenseArgs
    {
        public string LicenseType { get; set; }

        public string CompanyName { get; set; }

        public string ExpirationDate { get; set; }

        public string MacAddress { get; set; }

        public string Count { get; set; }

        public string Salt { get; set; }

        public int Version { get; set; }
    }

}
