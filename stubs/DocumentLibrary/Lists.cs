// Stand-in for the document-library server's Lists service (_vti_bin/Lists.asmx): the libraries,
// their fields and their documents, selected by a CAML query (And, Or, Eq, Neq, BeginsWith,
// Contains), a row limit and a paging position.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;

namespace DocumentLibrary
{
	[WebService(Namespace = Webs.Ns)]
	public class Lists : WebService
	{
		private static readonly string[][] FieldDefs =
		{
			new[] { "ID", "Counter" }, new[] { "GUID", "Guid" }, new[] { "FileLeafRef", "File" },
			new[] { "FileDirRef", "Lookup" }, new[] { "ServerUrl", "Computed" }, new[] { "Created", "DateTime" },
			new[] { "Modified", "DateTime" }, new[] { "File_x0020_Size", "Lookup" }
		};

		[WebMethod]
		public XmlNode GetListCollection()
		{
			XmlDocument doc = new XmlDocument();
			XmlElement lists = doc.CreateElement("Lists", Webs.Ns);
			foreach (string library in Store.Libraries())
				lists.AppendChild(ListElement(doc, library));
			return lists;
		}

		[WebMethod]
		public XmlNode GetList(string listName)
		{
			if (Store.LibraryFolder(listName) == null)
				throw new SoapException("No such list: " + listName, SoapException.ClientFaultCode);
			XmlDocument doc = new XmlDocument();
			XmlElement list = ListElement(doc, listName);
			XmlElement fields = (XmlElement)list.AppendChild(doc.CreateElement("Fields", Webs.Ns));
			for (int i = 0; i < FieldDefs.Length; i++)
			{
				XmlElement field = (XmlElement)fields.AppendChild(doc.CreateElement("Field", Webs.Ns));
				// The field IDs here are made from the field's position, the first being
				// {00000001-0000-0000-0000-000000000000}, unlike SharePoint, which gives its
				// built-in fields fixed GUIDs.
				field.SetAttribute("ID", new Guid(i + 1, 0, 0, new byte[8]).ToString("B"));
				field.SetAttribute("Name", FieldDefs[i][0]);
				field.SetAttribute("Type", FieldDefs[i][1]);
			}
			return list;
		}

		[WebMethod]
		public XmlNode GetListItems(string listName, string viewName, XmlNode query, XmlNode viewFields, string rowLimit, XmlNode queryOptions, string webID)
		{
			if (Store.LibraryFolder(listName) == null)
				throw new SoapException("No such list: " + listName, SoapException.ClientFaultCode);
			string site = Store.SiteUrl(Context.Request);
			string dir = new Uri(site).AbsolutePath.TrimStart('/') + "/" + listName;
			FileInfo[] files = Store.Documents(listName);
			var rows = new List<Dictionary<string, string>>();
			for (int i = 0; i < files.Length; i++)
			{
				string id = (i + 1).ToString(CultureInfo.InvariantCulture);
				rows.Add(new Dictionary<string, string>
				{
					{ "ID", id },
					{ "GUID", DocumentGuid(listName, files[i].Name) },
					{ "FileLeafRef", files[i].Name },
					{ "FileDirRef", dir },
					{ "ServerUrl", "/" + dir + "/" + files[i].Name },
					{ "Created", files[i].CreationTimeUtc.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture) },
					{ "Modified", files[i].LastWriteTimeUtc.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture) },
					{ "File_x0020_Size", files[i].Length.ToString(CultureInfo.InvariantCulture) }
				});
			}

			// Only And, Or, Eq, Neq, BeginsWith and Contains are understood here, each test is a
			// case-insensitive text match whatever the Value's Type, and And or Or take any number
			// of operands, unlike SharePoint's CAML, which has more operators, compares by type
			// and takes two operands.
			XmlNode where = query == null ? null : query.SelectSingleNode("descendant-or-self::*[local-name()='Where']");
			if (where != null && where.FirstChild != null)
				rows = rows.Where(r => Matches(where.FirstChild, r)).ToList();

			// The paging position is the ID of the last row of the previous page.
			XmlElement paging = queryOptions == null ? null : (XmlElement)queryOptions.SelectSingleNode("*[local-name()='Paging']");
			int after;
			// The position here is a bare row ID, unlike SharePoint's Paged=TRUE&p_ID=... token.
			if (paging != null && int.TryParse(paging.GetAttribute("ListItemCollectionPositionNext"), out after))
				rows = rows.Where(r => int.Parse(r["ID"], CultureInfo.InvariantCulture) > after).ToList();
			int limit;
			string next = null;
			if (int.TryParse(rowLimit, out limit) && limit > 0 && rows.Count > limit)
			{
				rows = rows.Take(limit).ToList();
				next = rows[limit - 1]["ID"];
			}

			var names = new List<string> { "ID" };
			if (viewFields != null)
				foreach (XmlElement fieldRef in viewFields.SelectNodes("*[local-name()='FieldRef']"))
					names.Add(fieldRef.GetAttribute("Name"));

			XmlDocument doc = new XmlDocument();
			XmlElement items = doc.CreateElement("listitems", Webs.Ns);
			XmlElement data = (XmlElement)items.AppendChild(doc.CreateElement("rs", "data", "urn:schemas-microsoft-com:rowset"));
			data.SetAttribute("ItemCount", rows.Count.ToString(CultureInfo.InvariantCulture));
			if (next != null) data.SetAttribute("ListItemCollectionPositionNext", next);
			foreach (var r in rows)
			{
				XmlElement row = (XmlElement)data.AppendChild(doc.CreateElement("z", "row", "#RowsetSchema"));
				foreach (string name in names.Distinct())
				{
					string value;
					if (!r.TryGetValue(name, out value)) continue;
					// Lookup and file values carry the row's ID in front, as the server sends them.
					if (name == "FileLeafRef" || name == "FileDirRef" || name == "File_x0020_Size")
						value = r["ID"] + ";#" + value;
					row.SetAttribute("ows_" + name, value);
				}
			}
			return items;
		}

		private static bool Matches(XmlNode condition, Dictionary<string, string> row)
		{
			XmlNode[] operands = condition.ChildNodes.OfType<XmlElement>().ToArray();
			switch (condition.LocalName)
			{
				case "And":
					return operands.All(o => Matches(o, row));
				case "Or":
					return operands.Any(o => Matches(o, row));
			}
			XmlElement fieldRef = (XmlElement)condition.SelectSingleNode("*[local-name()='FieldRef']");
			XmlNode valueNode = condition.SelectSingleNode("*[local-name()='Value']");
			string actual;
			row.TryGetValue(fieldRef.GetAttribute("Name"), out actual);
			actual = actual ?? string.Empty;
			string value = valueNode == null ? string.Empty : valueNode.InnerText;
			switch (condition.LocalName)
			{
				case "Eq":
					return string.Equals(actual, value, StringComparison.OrdinalIgnoreCase);
				case "Neq":
					return !string.Equals(actual, value, StringComparison.OrdinalIgnoreCase);
				case "BeginsWith":
					return actual.StartsWith(value, StringComparison.OrdinalIgnoreCase);
				case "Contains":
					return actual.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0;
				default:
					throw new SoapException("Unsupported query element: " + condition.LocalName, SoapException.ClientFaultCode);
			}
		}

		private static XmlElement ListElement(XmlDocument doc, string library)
		{
			XmlElement list = doc.CreateElement("List", Webs.Ns);
			list.SetAttribute("Name", library);
			list.SetAttribute("Title", library);
			list.SetAttribute("BaseType", "1");
			return list;
		}

		private static string DocumentGuid(string library, string name)
		{
			using (MD5 md5 = MD5.Create())
				return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(library + "/" + name))).ToString("B");
		}
	}
}
