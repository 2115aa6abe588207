/*
 * Builds and fills XmlDocument instances with XmlResolver cleared and DTD processing prohibited,
 * so external resources are not fetched and a document type declaration makes loading throw an
 * XmlException. The string overload of CreateXmlDocument defers to LoadXml. SetInnerXml parses a
 * fragment in a scratch document before moving its nodes into the target.
 */
using System.IO;
using System.Xml;

namespace Aras.Net
{
	internal static class XmlHelper
	{
		internal static XmlDocument CreateXmlDocument()
		{
			return new XmlDocument() { XmlResolver = null };
		}

		internal static XmlDocument CreateXmlDocument(string xml)
		{
			XmlDocument doc = CreateXmlDocument();
			LoadXml(doc, xml);
			return doc;
		}

		internal static XmlDocument CreateXmlDocument(Stream xmlStream)
		{
			XmlDocument doc = CreateXmlDocument();
			using (var xmlTextReader = new XmlTextReader(xmlStream) { DtdProcessing = DtdProcessing.Prohibit })
			{
				doc.Load(xmlTextReader);
			}
			return doc;
		}

		internal static void LoadXml(XmlDocument xmlDocument, string xmlValue)
		{
			// The resolver is cleared again because callers may pass a document they created
			// themselves.
			xmlDocument.XmlResolver = null;
			using (StringReader stringReader = new StringReader(xmlValue))
			using (XmlTextReader xmlTextReader = new XmlTextReader(stringReader) { DtdProcessing = DtdProcessing.Prohibit })
			{
				xmlDocument.Load(xmlTextReader);
			}
		}

		internal static void LoadXml(XmlDocument xmlDocument, Stream xmlStreamValue)
		{
			using (var xmlTextReader = new XmlTextReader(xmlStreamValue) { DtdProcessing = DtdProcessing.Prohibit })
			{
				xmlDocument.Load(xmlTextReader);
			}
		}

		internal static void SetInnerXml(XmlNode xmlNode, string xmlValue)
		{
			XmlDocument doc = new XmlDocument()
			{
				XmlResolver = null,
				PreserveWhitespace = xmlNode.OwnerDocument.PreserveWhitespace
			};
			// Wrapping in an outer element lets a fragment with several top-level nodes or bare
			// text parse as one document.
			using (StringReader sr = new StringReader("<outer>" + xmlValue + "</outer>"))
			using (XmlTextReader xtr = new XmlTextReader(sr) { DtdProcessing = DtdProcessing.Prohibit })
			{
				doc.Load(xtr);
			}
			// Only the children are removed; the node's attributes stay.
			while (xmlNode.HasChildNodes)
				xmlNode.RemoveChild(xmlNode.FirstChild);
			foreach (XmlNode child in doc.DocumentElement.ChildNodes)
			{
				// The parsed nodes belong to the scratch document, so each is imported into the
				// target's owner document before it can be appended.
				xmlNode.AppendChild(xmlNode.OwnerDocument.ImportNode(child, true));
			}
		}
	}
}
