/*
 * Loads the server control file into cached settings: license state, database connections,
 * operating parameters, SMTP server and update-check behavior. The base class supplies the parsed
 * document to ParseXmlConfig, which resets the error flag and runs the parsers in a fixed order. A
 * parser that finds a problem records it in _containsError and _errorDetails instead of throwing.
 * Several getters call CheckForError, so a broken file surfaces as a ServerConfigException when
 * they are used. License results go into HTTP application state, and the static license getters
 * read them back through the current request's call context.
 */
using System;
using System.Configuration;
using System.Data.Common;
using System.Globalization;
using System.Text;
using System.Web;
using System.Xml;

using System.Collections;

namespace Aras.Server.Core
{
    public partial class InnovatorServerConfig : Aras.Web.Configuration.ServerConfig
    {        
        #region Initialization
        /// <summary>
        /// Null until a parse finds at least one DB-Connection element; array order follows
        /// document order.
        /// </summary>
        private DbConnectionConfig[] _allDbConnections;
        /// <summary>
        /// Keyed by each operating_parameter key attribute; values are boxed int, long or string
        /// depending on the type attribute.
        /// </summary>
        private Hashtable _operatingParameters;      
        private SmptServerInfo _smptServerInfo;
        private UpdateCheckConfig _pUpdateCheckConfig;
        private XmlDocument _xmlConfig;
        private bool _containsError;
        /// <summary>
        /// Holds the message of the last parser that failed, so a later failure overwrites an
        /// earlier one.
        /// </summary>
        private string _errorDetails;
        /// <summary>
        /// Set only when license validation runs, so it stays null outside a web request or when
        /// lic_key is missing.
        /// </summary>
        private string _licenseInnovatorVersion;

        protected InnovatorServerConfig() : this("Innovator.xml", "InnovatorServerConfig.xml") { }

        protected InnovatorServerConfig(string basicConfigFileName, string configFileName) : base(basicConfigFileName, configFileName){}

        /// <summary>
        /// Factory handed to the base cache; it ignores its arguments and always uses the two
        /// default file names.
        /// </summary>
        private static Aras.Web.Configuration.ServerConfig CreateNewInstance(object[] @params)
        {
            return new InnovatorServerConfig();
        }

        /// <summary>
        /// The parsed configuration, cached until one of its files changes.
        /// </summary>
        public static InnovatorServerConfig GetServerConfig()
        {
            return (InnovatorServerConfig)GetServerConfig("Aras.Server.Core.InnovatorServerConfig#CachedServerConfig", CreateNewInstance);
        }

        private void SetError_MissingDerictive(string missingDerictive)
        {
            _containsError = true;
            _errorDetails = "Missing " + missingDerictive + " directive in the control file.";
        }

        private static string GetInnovatorVersion()
        {
            Version ver = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
            return ver.Major.ToString
                (System.Globalization.CultureInfo.InvariantCulture) + "." + 
                ver.Minor.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// The document is stored before parsing, so GetXmlConfig sees it even when a parser flags
        /// an error. License parsing runs first, and a later missing-connection error replaces its
        /// message.
        /// </summary>
        protected override void ParseXmlConfig(XmlDocument xmlConfig)
        {
            if (xmlConfig == null)
            {
                throw new ArgumentNullException("xmlConfig");
            }
            _xmlConfig = xmlConfig;
            _containsError = false;

            ParseLicense(xmlConfig);
            ParseDatabaseConnections(xmlConfig);
            ParseOperatingParameters(xmlConfig);
            ParseSmtpSettings(xmlConfig);
            ParseUpdateCheck(xmlConfig);
        }

        private void ParseUpdateCheck(XmlNode xmlConfig)
        {
            _pUpdateCheckConfig = new UpdateCheckConfig(xmlConfig.SelectSingleNode("/Innovator/UpdateCheck"));
        }

        private void ParseLicense(XmlNode xmlConfig)
        {
            // Outside a web request there is no application state, so the license is neither
            // validated nor able to flag an error.
            if (HttpContext.Current == null)
            {
                return;
            }
            ParseLicense_Impl(xmlConfig);
        }

        private void ParseLicense_Impl(XmlNode xmlConfig)
        {
            HttpApplicationState ap = HttpContext.Current.Application;
            
            XmlNode licKeyNd = xmlConfig.SelectSingleNode("/Innovator/License/@lic_key");
            if (!_containsError && licKeyNd == null) 
            { 
                SetError_MissingDerictive("lic_key");
            }

            XmlNode licCountNd = xmlConfig.SelectSingleNode("/Innovator/License/@lic_count");
            XmlNode licTypeNd = xmlConfig.SelectSingleNode("/Innovator/License/@lic_type");
            // lic_type, and lic_count below, default to 'Unlimited' when their attributes are
            // missing.
            string licType = "Unlimited";
            if (licTypeNd != null)
            {
                licType = licTypeNd.InnerText;
            }

            string licCompany = "";
            XmlNode licCompanyNd = xmlConfig.SelectSingleNode("/Innovator/License/@company");
            if (licCompanyNd != null)
            {
                licCompany = licCompanyNd.InnerText;
            }

            string licSalt = "";
            XmlNode licSaltNd = xmlConfig.SelectSingleNode("/Innovator/License/@act_key");
            if (licSaltNd != null)
            {
                licSalt = licSaltNd.InnerText;
            }
                        
            // Validation runs only when lic_key was found, so licKeyNd is non-null inside this
            // block.
            if (!_containsError)
            {
                string licCount = "Unlimited";
                if (licCountNd != null)
                {
                    licCount = licCountNd.InnerText;
                }
                string ver = GetInnovatorVersion();
                _licenseInnovatorVersion = ver;
                var args = new LicenseArgs
                {
                    Version = Aras.VisualBasic.CompilerServices.Conversions.ToInteger(ver.Replace(".", "")),
                    CompanyName = licCompany,
                    Count = licCount,
                    Salt = licSalt,
                    LicenseType = licType
                };
                
                if (License.Validate(args, licKeyNd.InnerText))
                {
                    // If either the type or the count is unlimited, lic_count gets the -9999
                    // marker, lic_max gets int.MaxValue as text, and the type is forced to
                    // 'Unlimited'.
                    if (licType == "Unlimited" || licCount == "Unlimited")
                    {
                        ap["lic_count"] = -9999;
                        licCount = int.MaxValue.ToString(CultureInfo.InvariantCulture);
                        licType = "Unlimited";
                    }
                    else
                    {
                        // A limited count is stored as the text from the file, not as an integer.
                        ap["lic_count"] = licCount;
                    }

                    ap["lic_max"] = licCount;
                    ap["lic_key"] = licKeyNd.InnerText;
                    ap["lic_type"] = licType;
                }
                else
                {
                    _containsError = true;
                    _errorDetails = "License Key is invalid.";
                }
            }
                        
            // Application state survives re-parsing, so on a missing or invalid key the stored key
            // is removed and both counts are reset to -9999 rather than keeping values from an
            // earlier load.
            if (_containsError)
            {
                ap.Remove("lic_key");
                ap["lic_max"] = -9999;
                ap["lic_count"] = -9999;
            }
        }
        
        /// <summary>
        /// Only elements with an id or a database attribute count. With none, the error is set and
        /// _allDbConnections keeps its previous value; two matches give length 1 and an array of
        /// two.
        /// </summary>
        private void ParseDatabaseConnections(XmlNode xmlConfig)
        {
            XmlNodeList dbNodes = xmlConfig.SelectNodes("/Innovator/DB-Connection[@id or @database]");
            int length = dbNodes.Count - 1;
            if (length < 0)
            {
                _containsError = true;
                _errorDetails = "No DB-Connection directives in the control file.";
                return;
            }
            if (length >= 0)
            {
                _allDbConnections = new DbConnectionConfig[length+1];
                for (int i = 0; i <= length; i++)
                {
                    _allDbConnections[i] = new DbConnectionConfig((XmlElement)dbNodes[i]);
                }
            }
        }

        private void ParseSmtpSettings(XmlNode xmlConfig)
        {
            XmlNode outNode = xmlConfig.SelectSingleNode("/Innovator/Mail/@SMTPServer");
            string smtpServerAddress = ""; 
            if (outNode!=null)
            {
                smtpServerAddress = outNode.InnerText;
            }
            // A missing, empty or all-blank SMTPServer value falls back to a fixed local default.
            if (string.IsNullOrEmpty(smtpServerAddress) || smtpServerAddress.Trim().Length==0)
            {
                smtpServerAddress = "127.0.0.1";
            }
            _smptServerInfo = new SmptServerInfo(smtpServerAddress);
        }
        
        private void ParseOperatingParameters(XmlNode xmlConfig)
        {
            _operatingParameters = new Hashtable();
            XmlElement node = null;
            foreach (XmlElement paramNode in xmlConfig.SelectNodes("/Innovator/operating_parameter"))
            {
                node = paramNode;
                string key = node.GetAttribute("key");
                string type = node.GetAttribute("type");
                object value = node.GetAttribute("value");

                // Type 'int' or 'lng' converts the value, e.g. value '30' with type 'int' is
                // stored as 30; any other type keeps the string.
                if (type == "int")
                {
                    value = Aras.VisualBasic.CompilerServices.Conversions.ToInteger(value);
                }
                else if (type == "lng")
                {
                    value = Aras.VisualBasic.CompilerServices.Conversions.ToLong(value);
                }

                //in some cases we dynamically change config variables, so we need to be sure we use last parameter value
                if (_operatingParameters.Contains(key))
                {
                    _operatingParameters.Remove(key);
                }

                _operatingParameters.Add(key, value);
            }
        }
	    #endregion

        internal static bool HasValidSubscription()
        {
            // The empty Item adds no issuer or name filter, so every add-on is reported.
            var requestDom = XML.CreateNewXMLDocument();
            var outDom = XML.CreateNewXMLDocument();

            requestDom.LoadXml("<Item/>");
            var configuration = GetServerConfig();
            configuration.GetLicenseInfo(requestDom.DocumentElement, outDom);

            XmlNode expiresOnNd = outDom.SelectSingleNode("//license/expires_on");

            DateTime subscriptionEndDate;

            // A missing or unparsable expires_on counts as no subscription; a date later than now
            // gives non-negative TotalDays and true.
            if (expiresOnNd != null && DateTime.TryParse(expiresOnNd.InnerText, out subscriptionEndDate))
            {    
                var timeLeft = subscriptionEndDate - DateTime.Now;
                return timeLeft.TotalDays >= 0;
            }
            
            return false;
        }

        /// <summary>
        /// Writes a license element to outDom holding one entry per add-on in the control file,
        /// optionally narrowed by the request's issuer and name. Each add-on can be passed through
        /// a validator whose non-empty result replaces it.
        /// </summary>
        internal void GetLicenseInfo(XmlElement item, XmlDocument outDom)
        {
            var mir = XML.MakeBordersImplementation(outDom);
            var licenseInfoEl =  XML.SetItemProperty(mir, "license", "");

            // expires_on is a constant, so HasValidSubscription depends only on the current clock.
            XML.SetItemProperty(licenseInfoEl, "expires_on", "2014-12-31");

            StringBuilder xpath = new StringBuilder("/Innovator/License/add-on");

            if (item != null)
            {
                var issuerEl = (XmlElement)item.SelectSingleNode("issuer");
                var nameEl = (XmlElement)item.SelectSingleNode("name");
                // A value containing an apostrophe would end the quoted XPath literal, so such a
                // filter is dropped and matching becomes broader instead.
                if (issuerEl != null && !issuerEl.IsEmpty && !issuerEl.InnerText.Contains("'"))
                {
                    xpath.AppendFormat("[@issuer='{0}']", issuerEl.InnerText);
                }

                if (nameEl != null && !nameEl.IsEmpty && !nameEl.InnerText.Contains("'")) 
                {
                    xpath.AppendFormat("[@name='{0}']", nameEl.InnerText);
                }
            }

            var xpathStr = xpath.ToString();

            XmlNodeList addOnNodes = _xmlConfig.SelectNodes(xpathStr);
            int i = 0;
            for (i = 0; i <= addOnNodes.Count - 1; i++)
            {
                XmlElement addOnNode = (XmlElement)addOnNodes[i];
                var validationTypeName = addOnNode.GetAttribute("validation");
                var issuer = addOnNode.GetAttribute("issuer");
                Type validationType = null;

                if (!string.IsNullOrEmpty(validationTypeName))
                {
                    // With throwOnError set, an unknown type name throws and stops the whole
                    // listing.
                    validationType = Type.GetType(validationTypeName, true);
                }
                else if (!string.IsNullOrEmpty(issuer) && issuer == "Aras Corp")
                {
                    validationType = typeof(License);
                }

                if (validationType != null)
                {
                    var manager = Server.Licensing.LicenseManagerFactory.CreateInstance(validationType);
                    var result = manager.Validate(addOnNode.OuterXml);
                    if (!string.IsNullOrEmpty(result))
                    {
                        var dom = XML.CreateNewXMLDocument();
                        dom.LoadXml(result);
                        addOnNode = dom.DocumentElement;
                    }
                }

                // Both file nodes and validator output belong to other documents, so they are
                // imported before being appended.
                XmlNode newNode = licenseInfoEl.OwnerDocument.ImportNode(addOnNode, true);
                licenseInfoEl.AppendChild(newNode);
            }

        }
        
        /// <summary>
        /// Returns a DBList element with one DB entry per connection, in file order, carrying the
        /// id resolved by DbConnectionConfig.
        /// </summary>
        public string GetDBListAsXml()
        {
            XmlDocument doc = XML.CreateNewXMLDocument();
            doc.LoadXml("<DBList/>");
            XmlElement result = doc.DocumentElement;
            for (int i = 0; i <= _allDbConnections.Length - 1; i++)
            {
                XmlElement outNode = XML.AppendNewNode(result, "DB");
                outNode.SetAttribute("id", _allDbConnections[i].GetId());
            }
            return doc.OuterXml;
        }

	    #region GetXXX methods
        private void CheckForError()
        {
            if (_containsError)
            {
                throw new ServerConfigException(_errorDetails);
            }
        }

        /// <summary>
        /// Hashtable returns null for an unknown key; unlike the getters below, this does not check
        /// for a parse error.
        /// </summary>
        internal object GetOperatingParameter(string parameterName)
        {
            return _operatingParameters[parameterName];
        }
        
        /// <summary>
        /// The default replaces only null, so a stored empty string is returned as is.
        /// </summary>
        internal object GetOperatingParameter(string parameterName, object defaultValue)
        {
            object result = GetOperatingParameter(parameterName);
            if (result == null)
            {
                result = defaultValue;
            }
            return result;
        }
        
        internal XmlElement GetDbXmlConfig(string dbId)
        {
            CheckForError();
            int iDb = 0;
            // Searching from the end means the last connection with a duplicate id wins; null when
            // no id matches.
            for (iDb = _allDbConnections.Length - 1; iDb >= 0; iDb += -1)
            {
                if (_allDbConnections[iDb].GetId() == dbId)
                {
                    return _allDbConnections[iDb].GetXmlConfig();
                }
            }
            return null;
        }

        internal SmptServerInfo GetSmtpServerInfo()
        {
            CheckForError();
            return _smptServerInfo;
        }
	    #endregion

         #region Properties

        internal UpdateCheckConfig UpdateCheck
        {
            get
            {
                CheckForError();
                return _pUpdateCheckConfig;
            }
        }
         #endregion

        #region Generic Helpers
        internal XmlDocument GetXmlConfig()
        {
            CheckForError();
            return _xmlConfig;
        }
        
        internal string GetConfigFilePath()
        {
            return ConfigFilePath;
        }
        
        internal static string GetLicenseKey()
        {
            return (string)InnovatorServerContext.Current.CCO.ApplicationII["lic_key"];
        }
        
        internal static int GetLicenseCount()
        {
            // May return the -9999 marker that ParseLicense_Impl stores for unlimited or failed
            // licenses.
            return Aras.VisualBasic.CompilerServices.Conversions.ToInteger(InnovatorServerContext.Current.CCO.ApplicationII["lic_count"]);
        }
        
        internal static int GetLicenseMax()
        {
            // For an unlimited type, int.MaxValue is returned without reading lic_max.
            if (Aras.VisualBasic.CompilerServices.Conversions.ToString(InnovatorServerContext.Current.CCO.ApplicationII["lic_type"]) != "Unlimited")
            {
                return Aras.VisualBasic.CompilerServices.Conversions.ToInteger(InnovatorServerContext.Current.CCO.ApplicationII["lic_max"]);
            }
            else
            {
                return int.MaxValue;
            }
        }

        internal static bool IsVerifiedLicenseType()
        {
            
            XmlNode licTypeNode = null;
            string licTypeNd = "Unlimited";

            // Reads the raw file each time; GetXmlConfig throws if the last parse recorded an
            // error.
            licTypeNode = GetServerConfig().GetXmlConfig().SelectSingleNode("/Innovator/License/@lic_type");
            if (licTypeNode != null)
            {
                licTypeNd = licTypeNode.InnerText;
            }

            // Only 'Verified', in any letter case, returns true; a missing attribute counts as
            // 'Unlimited'.
            if (string.Equals(licTypeNd, "Verified", StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }
            return false;
        }


        internal string GetLicenseInnovatorVersion()
        {
            return _licenseInnovatorVersion;
        }

        /// <summary>
        /// Reads the flag without throwing, so callers can test for a failed load before using the
        /// checking getters.
        /// </summary>
        internal bool InitFailed()
        {
            return _containsError;
        }
        
        internal string GetErrorDetails()
        {
            return _errorDetails;
        }
        #endregion

        internal class DbConnectionConfig
        {
            private readonly String _id;
            private readonly XmlElement _dbConnectionNd;

            internal DbConnectionConfig(XmlElement dbConnectionNd)
            {
                _id = dbConnectionNd.GetAttribute("id");
                // GetAttribute returns an empty string for a missing attribute, so the database
                // attribute serves as the id when id is absent or empty.
                if (_id == "")
                {
                    _id = dbConnectionNd.GetAttribute("database");
                }
                _dbConnectionNd = dbConnectionNd;
            }

            #region Getters
            internal string GetId()
            {
                return _id;
            }

            internal XmlElement GetXmlConfig()
            {
                return _dbConnectionNd;
            }
            #endregion

        }

        internal class SmptServerInfo
        {
            private readonly String _smtpServerAddress;

            internal SmptServerInfo(string smtpServerAddress)
            {
                _smtpServerAddress = smtpServerAddress;
            }

            internal string GetSmtpServerAddress()
            {
                return _smtpServerAddress;
            }
        }

        internal class UpdateCheckConfig
        {
            private readonly IntervalConfig _pInterval;

            internal UpdateCheckConfig(XmlNode configNode)
            {
                var typeName = String.Empty;
                if (configNode != null)
                {
                    var intervalNode = configNode.SelectSingleNode("Interval/@BehaviorTypeName");
                    if (intervalNode != null)
                    {
                        typeName = intervalNode.InnerText;
                    }
                }
                _pInterval = new IntervalConfig(typeName);
            }

            internal IntervalConfig Interval
            {
                get { return _pInterval; }
            }

            internal class IntervalConfig
            {
                private readonly string _typeName;

                internal IntervalConfig(string typeName)
                {
                    _typeName = typeName;
                }

                internal string TypeName
                {
                    get { return _typeName; }
                }
            }
        }
    }
}
