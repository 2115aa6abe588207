/*
 * Reports whether the cached feature tree is older than the configured update period. Main writes
 * "True" or "False" into the first Result node of outDom, which must already exist. IsExpired
 * reads UpdatePeriodDays from the FeatureTree config section and uses 7 when the section is
 * absent; a value of -1 turns expiry off. A tree with no modification date counts as expired.
 */
using Aras.Server.Configuration;
using Aras.Server.Licensing;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Configuration;
using System.Xml;

namespace Aras.Server.Core
{
    internal class IsFeatureTreeExpired : CCProxy, IInternalMethod
    {
        internal IsFeatureTreeExpired(CallContext callContext)
            : base(callContext)
        {
        }

        public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            XmlNode node = outDom.SelectSingleNode("//Result");
            Boolean isExpired = IsExpired();
            node.InnerText = isExpired.ToString();
        }

        internal Boolean IsExpired()
        {
            FeatureTreeConfigurationSection section = (FeatureTreeConfigurationSection)ConfigurationManager.GetSection("FeatureTree");

            Int32 packageExpirationDays = 0;
            if (section == null)
            {
                packageExpirationDays = 7;
            }
            else
            {
                packageExpirationDays = section.UpdatePeriodDays;
            }

            Boolean isExpired = false;
            if (packageExpirationDays != -1)
            {
                FeatureTree licenseModel = new FeatureTree(CCO.ErrorLookup);
                FeatureTreeInfo treeData = licenseModel.ConfigFilePathInfo;

                if (!treeData.modified_on.HasValue)
                {
                    isExpired = true;
                }
                else
                {
                    DateTime modification = Conversions.ToDate(treeData.modified_on);
                    DateTime responseDate = DateTime.Today;
                    // Today is taken at midnight, so a tree modified at 10:00 on the 1st with a
                    // 7-day period is not expired on the 8th (8th 00:00 is not after 8th 10:00)
                    // but is expired on the 9th.
                    isExpired = responseDate > modification.AddDays(packageExpirationDays);
                }
            }

            return isExpired;
        }
    }
}
