/*
 * Runs before a Feature License get and records in the session which federated properties the
 * request selects, for the after-get handler to fill in. An empty select or exactly '*' counts as
 * selecting both. Otherwise a case-insensitive substring search decides, so select='id,secure_id'
 * sets only the secure_id flag.
 */
using System;
using System.Xml;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	internal class FeatureLicenseBeforeGet : CCProxy, IInternalMethod
	{
		internal FeatureLicenseBeforeGet(CallContext callContext): base(callContext)
		{
		}
		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			XmlElement requestItem = CCO.XML.GetNotNullRequestItem(inDom);
			string selectedProperties = requestItem.GetAttribute("select");
			
			var isAdditionalDataSelected = !string.IsNullOrEmpty(selectedProperties) && Operators.CompareString(selectedProperties, "*", false) != 0 ? selectedProperties.IndexOf("additional_license_data", StringComparison.OrdinalIgnoreCase) > -1 : true;
			if(isAdditionalDataSelected)
			{
				CCO.Session.Add("isAdditionalDataSelected", true);
			}
			
			var isSecureIdSelected = !string.IsNullOrEmpty(selectedProperties) && Operators.CompareString(selectedProperties, "*", false) != 0 ? selectedProperties.IndexOf("secure_id", StringComparison.OrdinalIgnoreCase) > -1 : true;
			if(isSecureIdSelected)
			{
				CCO.Session.Add("isSecureIdSelected", true);
			}
		}
	}
}
