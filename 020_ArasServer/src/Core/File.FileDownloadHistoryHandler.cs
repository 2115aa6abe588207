/*
 * Records a file download in history. It builds a one-Item document from the request item's
 * attributes, copying idlist as id, and sets an action property of FileDownload. It then hands
 * that document to the history service, which writes into outDom.
 */
using System;
using Aras.Server.Security;

namespace Aras.Server.Core
{
	internal class FileDownloadHistoryHandler : CCProxy, IInternalMethod
	{
		internal FileDownloadHistoryHandler(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			System.Xml.XmlElement itemToAdd = CCO.XML.GetNotNullRequestItem(inDom);
			System.Xml.XmlDocument tempDom = XML.CreateNewXMLDocument();
			System.Xml.XmlElement itemNode = tempDom.CreateElement("Item");
			foreach (System.Xml.XmlAttribute attr in itemToAdd.Attributes)
			{
				// If the request carries both id and idlist, whichever attribute comes later in
				// attribute order overwrites the other.
				if (string.Equals(attr.Name, "idlist"))
				{
					itemNode.SetAttribute("id", attr.Value);
				}
				else
				{
					itemNode.SetAttribute(attr.Name, attr.Value);
				}
			}

			XML.SetItemProperty(itemNode, "action", "FileDownload");
			tempDom.AppendChild(itemNode);
			CCO.History.AddHistory(tempDom, outDom);
		}

		#endregion
	}
}
