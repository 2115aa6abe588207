/*
 * Before a container item is added, checks every file property given as a plain id value by
 * issuing a File get for each of those ids in one AML batch. Properties holding a nested Item not
 * marked skip are left out, as are properties absent from the request. Any fault in the batch
 * result is thrown, so the add stops there.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	internal class FileContainerItemsOnBeforeAdd : CCProxy, IInternalMethod
	{
		internal FileContainerItemsOnBeforeAdd(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			XmlElement itemToAdd = CCO.XML.GetNotNullRequestItem(inDom);
			var itemType = CCO.Cache.GetItemTypeFromCache(itemToAdd);
			IList<PropertyInfo> properties = itemType.GetPropertiesOfTypeFile(CCO);
			var propertiesNames = properties.Select(prop => prop.Name);
			List<string> propertiesToCheck = new List<string>();
			foreach (var propertyName in propertiesNames)
			{
				var xml = itemToAdd.SelectNodes(propertyName + "/Item[not(@action='skip')]");
				XmlNode property = xml.Count > 0 ? xml[0] : null;
				if (property == null)
				{
					var propertyValue = CCO.XML.GetItemProperty(itemToAdd, propertyName);
					if (propertyValue != null)
					{
						propertiesToCheck.Add(propertyName);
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
			string aml = "<AML>\r\n";
			foreach (var propertyName in propertiesToCheck)
			{
				// SecurityElement.Escape keeps the id from breaking the attribute; for example, an
				// id containing ' is written as &apos;. With doc and drawing both set, the AML
				// holds two get Items.
				aml += string.Format(System.Globalization.CultureInfo.InvariantCulture, "<Item type='File' action='get' id='{0}' />\r\n", System.Security.SecurityElement.Escape(CCO.XML.GetItemProperty(item, propertyName)));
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
