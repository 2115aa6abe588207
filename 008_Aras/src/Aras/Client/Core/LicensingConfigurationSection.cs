/*
 * Declares three string attributes of a configuration section that describe a license service: an
 * action namespace, a service name and a service URL. Each has a declared default that is returned
 * when the attribute is not given.
 */
using System;
using System.Configuration;
using System.Globalization;

namespace Aras.Client.Core
{
    public class LicensingConfigurationSection : ConfigurationSection
    {
        #region Public properties

        private const string ActionNamespaceStr = "actionNamespace";
        [ConfigurationProperty(ActionNamespaceStr, DefaultValue = "http://vendor.example/", IsRequired = false, IsKey = false)]
        public string ActionNamespace
        {
            get { return Convert.ToString(this[ActionNamespaceStr], CultureInfo.InvariantCulture); }
            set { this[ActionNamespaceStr] = value; }
        }

        private const string ServiceNameStr = "serviceName";
        [ConfigurationProperty(ServiceNameStr, DefaultValue = "IFeatureLicenseService", IsRequired = false, IsKey = false)]
        public string ServiceName
        {
            get { return Convert.ToString(this[ServiceNameStr], CultureInfo.InvariantCulture); }
            set { this[ServiceNameStr] = value; }
        }

        private const string ServiceUrlStr = "serviceUrl";
        /// <summary>
        /// Because of IsRequired, a section present in the config file must set serviceUrl or
        /// reading it raises ConfigurationErrorsException; the default applies to an instance
        /// created in code.
        /// </summary>
        [ConfigurationProperty(ServiceUrlStr, DefaultValue = "https://www.vendor.example/productservices/FeatureLicenseService/FeatureLicenseService.svc", IsRequired = true, IsKey = false)]
        public string ServiceUrl
        {
            get { return Convert.ToString(this[ServiceUrlStr], CultureInfo.InvariantCulture); }
            set { this[ServiceUrlStr] = value; }
        }
        #endregion
    }
}
