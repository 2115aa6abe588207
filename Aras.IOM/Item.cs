using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;

namespace Aras.IOM
{
	/// <summary>
	/// AML held in an XmlDocument. <see cref="dom"/> is the document; <see cref="node"/> is the one
	/// Item element this object stands for, and <see cref="nodeList"/> the Item elements when it
	/// stands for several (a result or a relationship list). A server response keeps its SOAP
	/// envelope in dom, so errors (SOAP faults) and plain results stay readable.
	/// </summary>
	public class Item
	{
		private const string SoapNamespaceCheck = "namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()=''";
		internal const string XPathBody = "/*[local-name()='Envelope' and (" + SoapNamespaceCheck + ")]/*[local-name()='Body' and (" + SoapNamespaceCheck + ")]";

		/// <summary>The Result element of a server response.</summary>
		public const string XPathResult = XPathBody + "/Result";

		/// <summary>The Fault element of a server response.</summary>
		public const string XPathFault = XPathBody + "/*[local-name()='Fault' and (" + SoapNamespaceCheck + ")]";

		public XmlDocument dom;
		public XmlElement node;
		public XmlNodeList nodeList;

		private readonly IServerConnection serverConnection;

		/// <summary>Files attached with attachPhysicalFile, by the id of their File item.</summary>
		internal readonly Dictionary<string, string> attachedFiles = new Dictionary<string, string>();

		protected internal Item(IServerConnection serverConnection)
		{
			this.serverConnection = serverConnection;
			this.dom = CreateXmlDocument();
		}

		internal Item(IServerConnection serverConnection, XmlDocument dom, XmlElement node)
		{
			this.serverConnection = serverConnection;
			this.dom = dom;
			this.node = node;
		}

		internal static XmlDocument CreateXmlDocument()
		{
			return new XmlDocument { XmlResolver = null };
		}

		/// <summary>Wraps a response document: its single Item, its list of Items, or none.</summary>
		internal static Item FromResponse(IServerConnection serverConnection, XmlDocument response)
		{
			var item = new Item(serverConnection, response, null);
			item.Bind();
			return item;
		}

		/// <summary>
		/// Points node and nodeList at the Items of dom: the root Item, the Items of a response's
		/// Result, or the Items under another root (such as AML).
		/// </summary>
		private void Bind()
		{
			node = null;
			nodeList = null;
			XmlElement root = dom.DocumentElement;
			if (root == null)
				return;
			if (root.LocalName == "Item")
			{
				node = root;
				return;
			}
			XmlNode container = root;
			if (root.LocalName == "Envelope")
			{
				container = dom.SelectSingleNode(XPathResult);
				if (container == null)
					return;
			}
			XmlNodeList items = container.SelectNodes("Item");
			if (items.Count == 1)
				node = (XmlElement)items[0];
			else if (items.Count > 1)
				nodeList = items;
		}

		public void loadAML(string AML)
		{
			dom.LoadXml(AML);
			Bind();
		}

		public override string ToString()
		{
			return node != null ? node.OuterXml : dom.OuterXml;
		}

		#region Item creation

		public Innovator getInnovator()
		{
			return new Innovator(serverConnection);
		}

		public Item newItem()
		{
			return getInnovator().newItem();
		}

		public Item newItem(string itemTypeName)
		{
			return getInnovator().newItem(itemTypeName);
		}

		public Item newItem(string itemTypeName, string action)
		{
			return getInnovator().newItem(itemTypeName, action);
		}

		#endregion

		#region Attributes

		public string getAttribute(string attributeName, string defaultValue)
		{
			if (node == null || !node.HasAttribute(attributeName))
				return defaultValue;
			return node.GetAttribute(attributeName);
		}

		public void setAttribute(string attributeName, string attributeValue)
		{
			RequireNode().SetAttribute(attributeName, attributeValue);
		}

		public void removeAttribute(string attributeName)
		{
			if (node != null)
				node.RemoveAttribute(attributeName);
		}

		public string getID()
		{
			string id = getAttribute("id", null);
			return string.IsNullOrEmpty(id) ? getProperty("id", "") : id;
		}

		public void setID(string id)
		{
			setAttribute("id", id);
		}

		public string getType()
		{
			return getAttribute("type", "");
		}

		public void setAction(string action)
		{
			setAttribute("action", action);
		}

		#endregion

		#region Properties

		/// <summary>The property element named propertyName (not a language-qualified one), or null.</summary>
		private XmlElement GetPropertyNode(string propertyName)
		{
			if (node == null)
				return null;
			foreach (XmlNode child in node.ChildNodes)
			{
				if (child is XmlElement && child.Name == propertyName && child.NamespaceURI.Length == 0)
					return (XmlElement)child;
			}
			return null;
		}

		private XmlElement GetOrAddPropertyNode(string propertyName)
		{
			return GetPropertyNode(propertyName) ?? (XmlElement)RequireNode().AppendChild(dom.CreateElement(propertyName));
		}

		private static XmlElement GetChildItem(XmlElement property)
		{
			foreach (XmlNode child in property.ChildNodes)
			{
				if (child is XmlElement && child.LocalName == "Item")
					return (XmlElement)child;
			}
			return null;
		}

		public string getProperty(string propertyName)
		{
			return getProperty(propertyName, null);
		}

		/// <summary>
		/// The text of the property, or for an item property holding an Item, that Item's id.
		/// A property that is not there gives defaultValue.
		/// </summary>
		public string getProperty(string propertyName, string defaultValue)
		{
			XmlElement property = GetPropertyNode(propertyName);
			if (property == null)
				return defaultValue;
			XmlElement item = GetChildItem(property);
			if (item != null)
				return new Item(serverConnection, dom, item).getID();
			return property.InnerText;
		}

		public void setProperty(string propertyName, string propertyValue)
		{
			XmlElement property = GetOrAddPropertyNode(propertyName);
			while (property.HasChildNodes)
				property.RemoveChild(property.FirstChild);
			property.InnerText = propertyValue ?? "";
		}

		public string getPropertyAttribute(string propertyName, string attributeName)
		{
			XmlElement property = GetPropertyNode(propertyName);
			if (property == null || !property.HasAttribute(attributeName))
				return null;
			return property.GetAttribute(attributeName);
		}

		public void setPropertyAttribute(string propertyName, string attributeName, string attributeValue)
		{
			GetOrAddPropertyNode(propertyName).SetAttribute(attributeName, attributeValue);
		}

		public void removePropertyAttribute(string propertyName, string attributeName)
		{
			XmlElement property = GetPropertyNode(propertyName);
			if (property != null)
				property.RemoveAttribute(attributeName);
		}

		public void setPropertyCondition(string propertyName, string condition)
		{
			setPropertyAttribute(propertyName, "condition", condition);
		}

		/// <summary>
		/// The Item a property holds; for a property holding only an id, a new Item of the
		/// property's type with that id. Null when the property is missing or empty.
		/// </summary>
		public Item getPropertyItem(string propertyName)
		{
			XmlElement property = GetPropertyNode(propertyName);
			if (property == null)
				return null;
			XmlElement item = GetChildItem(property);
			if (item != null)
				return new Item(serverConnection, dom, item);
			string id = property.InnerText;
			if (string.IsNullOrEmpty(id))
				return null;
			Item result = getInnovator().newItem(property.GetAttribute("type"));
			result.setID(id);
			return result;
		}

		public Item setPropertyItem(string propertyName, Item item)
		{
			if (item == null)
				throw new ArgumentNullException("item");
			XmlElement property = GetOrAddPropertyNode(propertyName);
			while (property.HasChildNodes)
				property.RemoveChild(property.FirstChild);
			var imported = (XmlElement)property.AppendChild(dom.ImportNode(item.RequireNode(), true));
			foreach (var file in item.attachedFiles)
				attachedFiles[file.Key] = file.Value;
			return new Item(serverConnection, dom, imported);
		}

		public Item getRelatedItem()
		{
			return getPropertyItem("related_id");
		}

		public string getRelatedItemID()
		{
			return getProperty("related_id");
		}

		#endregion

		#region Relationships and lists

		public bool isCollection()
		{
			return nodeList != null;
		}

		public int getItemCount()
		{
			if (nodeList != null)
				return nodeList.Count;
			return node != null ? 1 : 0;
		}

		public Item getItemByIndex(int index)
		{
			if (nodeList != null)
			{
				if (index < 0 || index >= nodeList.Count)
					throw new ArgumentOutOfRangeException("index");
				return new Item(serverConnection, dom, (XmlElement)nodeList[index]);
			}
			if (node == null || index != 0)
				throw new ArgumentOutOfRangeException("index");
			return new Item(serverConnection, dom, node);
		}

		public Item getRelationships()
		{
			return getRelationships(null);
		}

		/// <summary>The Relationships/Item children (of the given type) as a list Item.</summary>
		public Item getRelationships(string itemTypeName)
		{
			var result = new Item(serverConnection, dom, null);
			XmlElement relationships = node == null ? null : node["Relationships"];
			if (relationships == null)
				relationships = dom.CreateElement("Relationships");
			result.nodeList = string.IsNullOrEmpty(itemTypeName)
				? relationships.SelectNodes("Item")
				: relationships.SelectNodes("Item[@type=" + XPathLiteral(itemTypeName) + "]");
			return result;
		}

		/// <summary>
		/// Adds a copy of the item under Relationships and binds the given Item to that copy, so
		/// later changes to it are part of this item's AML.
		/// </summary>
		public void addRelationship(Item item)
		{
			if (item == null)
				throw new ArgumentNullException("item");
			XmlElement source = RequireNode();
			XmlElement relationships = source["Relationships"] ?? (XmlElement)source.AppendChild(dom.CreateElement("Relationships"));
			var imported = (XmlElement)relationships.AppendChild(dom.ImportNode(item.RequireNode(), true));
			foreach (var file in item.attachedFiles)
				attachedFiles[file.Key] = file.Value;
			item.dom = dom;
			item.node = imported;
			item.nodeList = null;
		}

		#endregion

		#region Results and errors

		public bool isError()
		{
			return dom.SelectSingleNode(XPathFault) != null;
		}

		/// <summary>An error with fault code 0, which the server gives when nothing was found.</summary>
		public bool isEmpty()
		{
			return isError() && getErrorCode() == "0";
		}

		private string GetFaultValue(string name)
		{
			XmlNode value = dom.SelectSingleNode(XPathFault + "/" + name);
			return value == null ? "" : value.InnerText;
		}

		public string getErrorCode()
		{
			return GetFaultValue("faultcode");
		}

		public string getErrorString()
		{
			return GetFaultValue("faultstring");
		}

		public string getErrorDetail()
		{
			return GetFaultValue("detail");
		}

		/// <summary>The text of the response's Result element.</summary>
		public string getResult()
		{
			XmlNode result = dom.SelectSingleNode(XPathResult);
			return result == null ? "" : result.InnerText;
		}

		#endregion

		#region Server calls

		/// <summary>
		/// Sends the item (ApplyItem), or the whole document when it is AML (ApplyAML), through
		/// the item's connection and returns the response.
		/// </summary>
		public Item apply()
		{
			XmlDocument inDom = CreateXmlDocument();
			string action;
			if (dom.DocumentElement != null && dom.DocumentElement.LocalName == "AML")
			{
				action = "ApplyAML";
				inDom.AppendChild(inDom.ImportNode(dom.DocumentElement, true));
			}
			else
			{
				action = "ApplyItem";
				inDom.AppendChild(inDom.ImportNode(RequireNode(), true));
			}
			return Send(action, inDom);
		}

		private Item Send(string action, XmlDocument inDom)
		{
			XmlDocument outDom = CreateXmlDocument();
			var connection = serverConnection as ServerConnectionBase;
			if (attachedFiles.Count > 0 && connection != null)
				connection.CallActionWithFiles(action, inDom, outDom, attachedFiles);
			else
				serverConnection.CallAction(action, inDom, outDom);
			return FromResponse(serverConnection, outDom);
		}

		private Item ApplyAction(string action, string select)
		{
			Item request = newItem(getType(), action);
			request.setID(getID());
			if (select != null)
				request.setAttribute("select", select);
			return request.apply();
		}

		/// <summary>Locks the item on the server; on success this item shows the new lock.</summary>
		public Item lockItem()
		{
			Item result = ApplyAction("lock", null);
			if (!result.isError())
				setProperty("locked_by_id", result.getProperty("locked_by_id", serverConnection.getUserID()));
			return result;
		}

		public Item unlockItem()
		{
			Item result = ApplyAction("unlock", null);
			if (!result.isError())
				setProperty("locked_by_id", result.getProperty("locked_by_id", ""));
			return result;
		}

		/// <summary>0: not locked, 1: locked by the connection's user, 2: locked by another user.</summary>
		public int getLockStatus()
		{
			string lockedById = getProperty("locked_by_id", "");
			if (lockedById.Length == 0)
				return 0;
			return string.Equals(lockedById, serverConnection.getUserID(), StringComparison.OrdinalIgnoreCase) ? 1 : 2;
		}

		/// <summary>Reads the lock from the server into this item; -1 when the server gives an error.</summary>
		public int fetchLockStatus()
		{
			Item result = ApplyAction("get", "locked_by_id");
			if (result.isError())
				return -1;
			setProperty("locked_by_id", result.getProperty("locked_by_id", ""));
			return getLockStatus();
		}

		/// <summary>
		/// Attaches a local file to this File item: apply() then sends it with the item to the
		/// vault. The item gets an id if it has none.
		/// </summary>
		public void attachPhysicalFile(string filePath)
		{
			if (!File.Exists(filePath))
				throw new FileNotFoundException("The file to attach does not exist.", filePath);
			string id = getID();
			if (id.Length == 0)
			{
				id = Guid.NewGuid().ToString("N", CultureInfo.InvariantCulture).ToUpperInvariant();
				setID(id);
			}
			if (getProperty("filename", "").Length == 0)
				setProperty("filename", Path.GetFileName(filePath));
			attachedFiles[id] = Path.GetFullPath(filePath);
		}

		#endregion

		/// <summary>Replaces doc with a SOAP fault envelope (code SOAP-ENV:Server) telling message.</summary>
		internal static void CreateFault(XmlDocument doc, string message)
		{
			const string soap = "http://schemas.xmlsoap.org/soap/envelope/";
			doc.RemoveAll();
			XmlElement envelope = (XmlElement)doc.AppendChild(doc.CreateElement("SOAP-ENV", "Envelope", soap));
			XmlElement fault = (XmlElement)envelope.AppendChild(doc.CreateElement("SOAP-ENV", "Body", soap)).AppendChild(doc.CreateElement("SOAP-ENV", "Fault", soap));
			fault.AppendChild(doc.CreateElement("faultcode")).InnerText = "SOAP-ENV:Server";
			fault.AppendChild(doc.CreateElement("faultstring")).InnerText = message;
			fault.AppendChild(doc.CreateElement("detail")).InnerText = message;
		}

		internal XmlElement RequireNode()
		{
			if (node == null)
				throw new InvalidOperationException("The Item does not hold a single Item node.");
			return node;
		}

		internal static string XPathLiteral(string value)
		{
			if (value.IndexOf('\'') < 0)
				return "'" + value + "'";
			return "concat('" + value.Replace("'", "',\"'\",'") + "')";
		}
	}
}
