/*
 * Post-processes the result of a Feature License get. Flags left in the session by the before-get
 * handler mark which federated properties were requested. Each flag is consumed, and the matching
 * property on every returned Item is filled from its decrypted license_data. Callers without root
 * or admin identity then get license_data and secure_id replaced with a notice text.
 */
using System.Collections.Generic;
using System.Security;
using System.Xml;
using Aras.Server.Configuration;
using Aras.Server.Licensing;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	internal class FeatureLicenseAfterGet : CCProxy, IInternalMethod
	{
		internal FeatureLicenseAfterGet(CallContext callContext): base(callContext)
		{
		}
		
		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			// Removing the flag at once keeps it from affecting a later get in the same session.
			if (!(CCO.Session["isAdditionalDataSelected"] == null))
			{
				CCO.Session.Remove("isAdditionalDataSelected");
				UpdateFederatedProperty(inDom, "additional_license_data");
			}

			if (!(CCO.Session["isSecureIdSelected"] == null))
			{
				CCO.Session.Remove("isSecureIdSelected");
				UpdateFederatedProperty(inDom, "secure_id");
			}

			// This check runs after the updates, so a secure_id just filled from the license is
			// also overwritten for non-admins.
			if (!Permissions.UserHasRootOrAdminIdentityInternal())
			{
				HideProperty(inDom, "license_data");
				HideProperty(inDom, "secure_id");
			}
		}
		
		/// <summary>
		/// Sets the named property on each Item under Envelope/Body/Result to a message naming that
		/// property, so the real value does not reach the caller.
		/// </summary>
		private static void HideProperty(XmlNode inDom, string propertyName)
		{
			XmlNodeList deveploperNodes = inDom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
			foreach (XmlElement node in deveploperNodes)
			{
				XML.SetItemProperty(node, propertyName, "Administrators only have permissions to see " + propertyName +" property.");
			}
		}
		
		private void UpdateFederatedProperty(XmlNode inDom, string federatedPropertyName)
		{
			XmlNodeList requestNodes = inDom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
			XmlNodeList deveploperNodes = requestNodes;
			
			// When the returned Items carry no license_data, a second get by id list reads it with
			// server events off, and that get's Items become the source instead of the response.
			if (inDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item/license_data") == null)
			{
				List<string> idList = new List<string>();
				foreach (XmlElement node in requestNodes)
				{
					idList.Add(node.GetAttribute("id"));
				}
				
				XmlDocument sourceDom = CreateXMLDocument();
				XmlDocument resultDom = CreateXMLDocument();

				sourceDom.LoadXml("<Item type='Feature License' action='get' serverEvents='0' select='license_data' idlist='" + SecurityElement.Escape(string.Join(",", idList)) + "'/>");
				CCO.GetItem.GetItemInternal(sourceDom, resultDom);

				deveploperNodes = resultDom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
			}
			
			// Maps each source Item id to its encrypted license_data so that returned Items are
			// matched by id; a returned Item without an entry is left unchanged.
			var innerContentRelatedID = new Dictionary<string, string>();
			foreach (XmlElement node in deveploperNodes)
			{
				innerContentRelatedID.Add(node.GetAttribute("id"), XML.GetNodeElement(node, "license_data"));
			}
			
			foreach (XmlElement node in requestNodes)
			{
				if (innerContentRelatedID.ContainsKey(node.GetAttribute("id")))
				{
					var licenseData = innerContentRelatedID[node.GetAttribute("id")];
					XmlDocument libDoc = LicenseManager.Decrypt(licenseData);
					string needFeatureValue = XML.GetNodeElement(libDoc.DocumentElement, federatedPropertyName);
					XML.SetItemProperty(node, federatedPropertyName, needFeatureValue);
				}
			}
		}
	}
}
