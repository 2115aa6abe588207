/*
 * Before a container item is updated, checks file properties whose value changes to a new
 * non-empty id. It turns the request item into a get, loads the stored items it targets, and
 * compares each file property's requested value with the stored one. Changed ids are fetched as
 * Files in one AML batch, and any fault there is thrown, so the update stops. Clearing a property
 * or keeping its value triggers no check.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	internal class FileContainerItemsOnBeforeUpdate : CCProxy, IInternalMethod
	{
		internal FileContainerItemsOnBeforeUpdate(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			XmlElement itemToAdd = CCO.XML.GetNotNullRequestItem(inDom);
			var itemType = CCO.Cache.GetItemTypeFromCache(itemToAdd);
			XmlDocument outDomOfGet = XML.CreateNewXMLDocument();
			XmlDocument inDomOfGet = XML.CreateNewXMLDocument();
			// ImportNode with deep false copies the item element and its attributes but no child
			// properties, so the get is built only from the request's attributes.
			inDomOfGet.AppendChild(inDomOfGet.ImportNode(itemToAdd, false));
			XmlElement selectedItemNode = inDomOfGet.DocumentElement;
			// select is removed and action and type are overwritten, so the request's own action
			// does not reach the get.
			selectedItemNode.RemoveAttribute("select");
			selectedItemNode.SetAttribute("action", "get");
			selectedItemNode.SetAttribute("type", itemType.Name);
			CCO.GetItem.GetItemInternal(inDomOfGet, outDomOfGet);
			if (XML.HasAnyFault(outDomOfGet))
			{
				throw new InnovatorServerException(outDomOfGet);
			}

			var itemsNodes = outDomOfGet.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
			var changedItems = itemsNodes.Cast<XmlElement>().ToList();
			IList<PropertyInfo> properties = itemType.GetPropertiesOfTypeFile(CCO);
			var propertiesNames = properties.Select(prop => prop.Name);
			List<string> propertiesToCheck = new List<string>();
			foreach (var propertyName in propertiesNames)
			{
				var xml = itemToAdd.SelectNodes(propertyName + "/Item[not(@action='skip')]");
				XmlNode property = xml.Count > 0 ? xml[0] : null;
				if (property == null)
				{
					foreach (var item in changedItems)
					{
						var valueFromDb = string.Empty;
						var newValue = CCO.XML.GetItemProperty(itemToAdd, propertyName);
						if (item != null)
						{
							valueFromDb = CCO.XML.GetItemProperty(item, propertyName);
						}

						// A property missing from the request falls back to the stored value and
						// counts as unchanged. For example, stored A and requested B gives a check
						// of B, while requested empty gives none.
						if (newValue == null)
						{
							newValue = valueFromDb;
						}

						// Each property is added once, even when several stored items differ.
						if (!string.IsNullOrEmpty(newValue) && !string.Equals(newValue, valueFromDb) && !propertiesToCheck.Contains(propertyName))
						{
							propertiesToCheck.Add(propertyName);
						}
					}
				}
			}

			if (propertiesToCheck.Count > 0)
			{
				CheckFileProperties(itemToAdd, propertiesToCheck);
			}
		}

		private void CheckFileProperties(XmlNode item, IEnumerable<string> propertiesToCheck)
		{
			string aml = "<AML>";
			foreach (var propertyName in propertiesToCheck)
			{
				aml += string.Format(System.Globalization.CultureInfo.InvariantCulture, "<Item type='File' action='get' id='{0}' />", System.Security.SecurityElement.Escape(CCO.XML.GetItemProperty(item, propertyName)));
			}

			aml += "</AML>";
			XmlDocument inDom = XML.CreateNewXMLDocument();
			inDom.LoadXml(aml);
			XmlDocument outDom = XML.CreateNewXMLDocument();
			CCO.Utilities.ApplyAML(inDom, outDom);
			if (XML.HasAnyFault(outDom))
			{
				throw new InnovatorServerException(outDom);
			}
		}

		#endregion
	}
}
