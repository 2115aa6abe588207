/*
 * Exposes two attributes of a configuration section: whether the caching module is on (default
 * true) and a files revision string (default "std"). The revision is validated both when it is set
 * and on every read, so a bad value in the config file throws at its first read rather than at
 * load.
 */
using System;
using System.Configuration;
using System.Globalization;

namespace Aras.Client.Core
{
    public class CachingModuleConfigurationSection : ConfigurationSection
    {
        #region Public properties

        private const string ModuleEnabledStr = "moduleEnabled";
        [ConfigurationProperty(ModuleEnabledStr, DefaultValue = true, IsRequired = false, IsKey = false)]
        public bool ModuleEnabled
        {
            get { return Convert.ToBoolean(this[ModuleEnabledStr], CultureInfo.InvariantCulture); }
            set { this[ModuleEnabledStr] = value; }
        }

        private const string FilesRevisionStr = "filesRevision";
        [ConfigurationProperty(FilesRevisionStr, DefaultValue = "std", IsKey = false, IsRequired = false)]
        public string FilesRevision
        {
            get
            {
                string result = Convert.ToString(this[FilesRevisionStr], CultureInfo.InvariantCulture);
                ValidateFilesRevisionValue(result);
                return result;
            }
            set
            {
                ValidateFilesRevisionValue(value);
                this[FilesRevisionStr] = value;
            }
        }

        /// <summary>
        /// Rejects null and any value with a forward or back slash, because a slash would split the
        /// salt that ClientConfig builds from this value across more than one URL path segment.
        /// </summary>
        private static void ValidateFilesRevisionValue(string value)
        {
            if ( value == null ) { throw new ArgumentNullException("value"); }
            
            if ( -1 < value.IndexOf('/') || -1 < value.IndexOf('\\'))
            {
                throw new ArgumentException(@"Characters '/' and '\' are prohibited in filesRevision value");
            }
        }
        #endregion
    }
}
