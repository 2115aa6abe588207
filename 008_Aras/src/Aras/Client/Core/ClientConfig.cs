/*
 * Builds the client configuration on top of ServerConfig. The constructor loads three .NET
 * configuration sections and falls back to default-valued instances when a section is absent. The
 * ParseXmlConfig override reads operating parameters, the Windows auth flag, an optional hook
 * object loaded by reflection, banner settings and IEClient settings from the XML document.
 * BannerHeight and BannerUrl pass their parsed values through the hook on every read, so a loaded
 * hook can replace them; the other getters return stored or section values directly.
 */
using System;
using System.Collections;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Configuration;
using System.Reflection;
using System.Xml;
using System.Web;
using Aras.Innovator;
using Aras.Web.Configuration;
using Assembly = System.Reflection.Assembly;

namespace Aras.Client.Core
{
    public class ClientConfig : ServerConfig
    {
        /// <summary>
        /// Filled by ParseXmlConfig from operating_parameter elements; each value is an int, a long
        /// or a string, depending on the element's type attribute.
        /// </summary>
        private Hashtable OperatingParameters;
        /// <summary>
        /// Created from the AssemblyName and TypeName attributes. It stays null when no
        /// AssemblyName is configured, and then Invoke_Client_Config returns its defaults
        /// unchanged.
        /// </summary>
        private object ClientConfigHook;
        private MethodInfo Client_Config_MethodInfo;
        private int _bannerHeight;
        private string _bannerUrl;
        /// <summary>
        /// Null means the FullWindowsAuthIsEnabled attribute was absent or empty.
        /// </summary>
        private bool? _fullWindowsAuthIsEnabled;
        //Configuration sections
        private CachingModuleConfigurationSection _cachingModuleConfigSection;
        private LicensingConfigurationSection _licensingModuleConfigSection;
        [SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "FireFox")]
        public FireFoxConfigurationSection FireFoxConfigurationSection { get; private set; }

        /// <summary>
        /// Each missing section is replaced by a new instance, so the getters below never see null
        /// and fall back to the sections' declared defaults.
        /// </summary>
        private ClientConfig()
            : base("innovator.xml", "ServerConfig.xml")
        {
            _cachingModuleConfigSection = (CachingModuleConfigurationSection)ConfigurationManager.GetSection("cachingModule");
            if (_cachingModuleConfigSection == null)
            {
                _cachingModuleConfigSection = new CachingModuleConfigurationSection();
            }

            _licensingModuleConfigSection = (LicensingConfigurationSection)ConfigurationManager.GetSection("licensingModule");
            if (_licensingModuleConfigSection == null)
            {
                _licensingModuleConfigSection = new LicensingConfigurationSection();
            }

            FireFoxConfigurationSection = (FireFoxConfigurationSection)ConfigurationManager.GetSection("fireFoxConfig");
            if (FireFoxConfigurationSection == null)
            {
                FireFoxConfigurationSection = new FireFoxConfigurationSection();
            }
        }

        [SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")]
        public static new ClientConfig GetServerConfig()
        {
            // Passes a cache key and the factory to the base lookup; the cast relies on
            // CreateNewInstance having produced a ClientConfig.
            return (ClientConfig) GetServerConfig("CachedServerConfig", CreateNewInstance);
        }

        /// <summary>
        /// The parameters are ignored, and every call builds a fresh ClientConfig.
        /// </summary>
        private static ServerConfig CreateNewInstance(params object[] parameters)
        {
            return new ClientConfig();
        }

        protected override void ParseXmlConfig(XmlDocument xmlConfig)
        {
            if (xmlConfig == null)
                return;

            base.ParseXmlConfig(xmlConfig);

            // Recreated on each parse, so parameters removed from the XML do not carry over.
            OperatingParameters = new Hashtable();

            {
                foreach (XmlElement operatingParameter in xmlConfig.SelectNodes(@"/Innovator/operating_parameter"))
                {
                    string key = operatingParameter.GetAttribute("key");
                    string type = operatingParameter.GetAttribute("type");

                    object val = operatingParameter.GetAttribute("value");
                    // Values of type "int" and "lng" are parsed with the invariant culture and
                    // throw FormatException when not numeric, including an empty or missing value
                    // attribute. Any other type keeps the raw string, and for a repeated key the
                    // last element wins.
                    if (type == "int")
                        val = Convert.ToInt32(val, CultureInfo.InvariantCulture);
                    else if (type == "lng")
                        val = Convert.ToInt64(val, CultureInfo.InvariantCulture);

                    OperatingParameters[key] = val;
                }
            }

            var configElem = (XmlElement)xmlConfig.SelectSingleNode(@"/Innovator/ClientConfig");

            if (configElem != null)
            {
                // Only the exact, case-sensitive "true" gives true; any other non-empty value,
                // such as "True", gives false. An empty or missing attribute leaves the field as
                // it was.
                if (configElem.GetAttribute("FullWindowsAuthIsEnabled") is var isEnabled && !string.IsNullOrEmpty(isEnabled))
                {
                    _fullWindowsAuthIsEnabled = isEnabled.Equals("true", StringComparison.Ordinal);
                }

                string assemblyName = configElem.GetAttribute("AssemblyName");

                if (!string.IsNullOrEmpty(assemblyName))
                {
                    string typeName = configElem.GetAttribute("TypeName");
                    // Loads the named assembly, creates TypeName from it and binds
                    // Client_config(string, object) by exact signature; SetApplicationCfg then
                    // receives the whole XML document. TypeName must name a type in that assembly,
                    // and load failures propagate out of ParseXmlConfig.
                    var assembly = Assembly.Load(assemblyName);
                    ClientConfigHook = assembly.CreateInstance(typeName);
                    Type clientConfigType = ClientConfigHook.GetType();

                    Client_Config_MethodInfo = clientConfigType.GetMethod("Client_config", BindingFlags.Public | BindingFlags.Instance,
                        null, new[] { typeof(string), typeof(object) }, null);

                    // Set assembly configuration
                    clientConfigType.InvokeMember("SetApplicationCfg",
                        BindingFlags.Public | BindingFlags.InvokeMethod | BindingFlags.Instance,
                        null,
                        ClientConfigHook,
                        new object[] { xmlConfig },
                        CultureInfo.InvariantCulture);
                }
            }

            // These run whether or not a ClientConfig element exists, so the banner and IEClient
            // fields get their defaults on every successful parse.
            ParseUITailoringSection(xmlConfig);
            ParseIeClientSection(xmlConfig);
        }


        private void ParseUITailoringSection(XmlDocument xmlConfig)
        {
            var UITailoringElem = (XmlElement)xmlConfig.SelectSingleNode(@"/Innovator/UI-Tailoring");

            // Height defaults to 50 when the UI-Tailoring element or its banner_height attribute
            // is missing or empty; a non-numeric value makes int.Parse throw.
            string height = UITailoringElem?.GetAttribute("banner_height");
            if (string.IsNullOrEmpty(height))
            {
                _bannerHeight = 50;
            }
            else
            {
                _bannerHeight = int.Parse(height, CultureInfo.InvariantCulture);
            }

            // A missing element and a missing attribute both give an empty string.
            _bannerUrl = UITailoringElem?.GetAttribute("banner_url") ?? string.Empty;
        }


        private Aras.Innovator.SyncMode5 _requiredSyncMode5;
        private bool _disableHttpWebRequestCacheForLocalhost;

        //IEClient section properties
        private void ParseIeClientSection(XmlDocument xmlConfig)
        {
            // Defaults are reset on every parse. When several IEClient elements exist, each is
            // applied in document order, so for each attribute the last element that sets it wins.
            _requiredSyncMode5 = Aras.Innovator.SyncMode5.Auto;
            _disableHttpWebRequestCacheForLocalhost = false;  //If nothing was defined in the configuration - set default value to 'false'
            XmlNodeList IeClientNodes = xmlConfig.SelectNodes(@"/Innovator/IEClient");
            if (IeClientNodes != null)
            {
                foreach (XmlElement ieClientNode in IeClientNodes)
                {
                    string requiredSyncMode5Str = ieClientNode.GetAttribute("RequiredSyncMode5");
                    // Enum.Parse here is case-sensitive and throws ArgumentException for a name
                    // that is not a SyncMode5 member.
                    if (!string.IsNullOrEmpty(requiredSyncMode5Str))
                    {
                        ////parse and set RequiredSyncMode5
                        _requiredSyncMode5 = (Aras.Innovator.SyncMode5)Enum.Parse(typeof(Aras.Innovator.SyncMode5), requiredSyncMode5Str);
                    }
                    string disableHttpWebRequestCacheForLocalhostStr = ieClientNode.GetAttribute("DisableHttpWebRequestCacheForLocalhost");
                    if (!string.IsNullOrEmpty(disableHttpWebRequestCacheForLocalhostStr))
                    {
                        //parse and set DisableHttpWebRequestCacheForLocalhost
                        bool bVal = false;
                        // TryParse accepts "true" or "false" in any casing; any other text falls
                        // back to false instead of throwing.
                        if (System.Boolean.TryParse(disableHttpWebRequestCacheForLocalhostStr, out bVal))
                            _disableHttpWebRequestCacheForLocalhost = bVal;
                        else
                            _disableHttpWebRequestCacheForLocalhost = false;
                    }
                }
            }
        }


        /// <summary>
        /// Both overloads return the given default unless a hook is loaded; then the hook's
        /// Client_config result, converted back to the overload's type, replaces it. A loaded hook
        /// must expose Client_config(string, object), because the call goes through the bound
        /// MethodInfo.
        /// </summary>
        private int Invoke_Client_Config(string key, int value)
        {
            int retValue = value;
            if (ClientConfigHook != null)
            {
                retValue = Convert.ToInt32(Client_Config_MethodInfo.Invoke(ClientConfigHook, new object[] { key, value }), CultureInfo.InvariantCulture);
            }
            return retValue;
        }

        private string Invoke_Client_Config(string key, string value)
        {
            string retValue = value;
            if (ClientConfigHook != null)
            {
                retValue = Convert.ToString(Client_Config_MethodInfo.Invoke(ClientConfigHook, new object[] { key, value }), CultureInfo.InvariantCulture);
            }
            return retValue;
        }

        public int BannerHeight
        {
            get
            {
                // Read through the hook on every access, so the hook receives the key
                // "banner_height" and may replace the parsed value.
                return Invoke_Client_Config("banner_height", _bannerHeight);
            }
        }

        public Uri BannerUrl
        {
            get
            {

                // Stays null when the configured or hook-supplied string cannot be parsed as a
                // URI; relative values such as a plain path are accepted.
                Uri bannerUrl = null;

                try
                {
                    bannerUrl = new Uri(Invoke_Client_Config("banner_url", _bannerUrl), UriKind.RelativeOrAbsolute);
                }
                catch (ArgumentException)
                {
                }
                catch (UriFormatException)
                {
                }

                return bannerUrl;

            }
        }

        public bool UseCachingModule
        {
            // True unless the cachingModule section sets moduleEnabled to false.
            get { return _cachingModuleConfigSection.ModuleEnabled; }
        }

        public string SaltForCachedUrls
        {
            get
            {
                // FilesRevision throws when the configured value contains a slash. The result
                // joins it to the executing assembly's version with an underscore, for example
                // "std_" followed by the dotted version for the default revision, so the salt
                // changes when either part changes.
                string filesRevision = _cachingModuleConfigSection.FilesRevision;
                string appRevision = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                filesRevision = string.Format(CultureInfo.InvariantCulture, @"{0}_{1}", filesRevision, appRevision);
                return filesRevision;
            }
        }

        public new string ConfigFilePath
        {
            get { return base.ConfigFilePath; }
        }

        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Auth")]
        public bool? FullWindowsAuthIsEnabled => _fullWindowsAuthIsEnabled;

        /// <summary>
        /// These three read the licensingModule section, or its declared defaults when the section
        /// is absent.
        /// </summary>
        public string ActionNamespace
        {
            get { return _licensingModuleConfigSection.ActionNamespace; }            
        }

        public string ServiceName
        {
            get { return _licensingModuleConfigSection.ServiceName; }
        }

        public string ServiceUrl
        {
            get { return _licensingModuleConfigSection.ServiceUrl; }
        }


        public Aras.Innovator.SyncMode5 RequiredSyncMode5
        {
            get { return _requiredSyncMode5;  }
        }

        public bool DisableHttpWebRequestCacheForLocalhost
        {
            get { return _disableHttpWebRequestCacheForLocalhost;  }
        }

        /// <summary>
        /// Returns null for an unknown name; a null name makes the Hashtable throw
        /// ArgumentNullException.
        /// </summary>
        public object GetOperatingParameter(string parameterName)
        {
            return OperatingParameters[parameterName];
        }

        public object GetOperatingParameter(string parameterName, object defaultValue)
        {
            // Stored values are never null, so the default applies only to names that were not in
            // the XML.
            object value = GetOperatingParameter(parameterName);
            if (value == null)
                return defaultValue;

            return value;
        }
    }
}
