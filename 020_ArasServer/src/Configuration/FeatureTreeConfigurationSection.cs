/*
 * Reads an optional integer from the feature_tree_update_period_days attribute, which falls back
 * to 7 when absent.
 */
namespace Aras.Server.Configuration
{
    using System.Configuration;

    public class FeatureTreeConfigurationSection : ConfigurationSection
    {
        [ConfigurationProperty("feature_tree_update_period_days", DefaultValue = 7, IsRequired = false)]
        public int UpdatePeriodDays
        {
            get { return (int)this["feature_tree_update_period_days"]; }
            set { this["feature_tree_update_period_days"] = value; }
        }
    }
}
