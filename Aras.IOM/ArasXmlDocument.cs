using System.Xml;

namespace MSXML2
{
	/// <summary>
	/// A DOM node as the client object model hands it to scripts and controls
	/// (ArasXmlDocument.SelectSingleNode), with the members its callers use.
	/// </summary>
	public interface IXMLDOMNode
	{
		IXMLDOMNode SelectSingleNode(string queryString);

		string InnerText { get; }
	}
}

namespace Aras.IOM
{
	/// <summary>
	/// An XmlDocument whose SelectSingleNode answers with MSXML2.IXMLDOMNode, for callers that
	/// pass it to IServerConnection.CallAction and read the answer as a DOM.
	/// </summary>
	public class ArasXmlDocument : XmlDocument
	{
		public ArasXmlDocument()
		{
			XmlResolver = null;
		}

		public new MSXML2.IXMLDOMNode SelectSingleNode(string xpath)
		{
			return DomNode.Wrap(base.SelectSingleNode(xpath));
		}

		private sealed class DomNode : MSXML2.IXMLDOMNode
		{
			private readonly XmlNode node;

			private DomNode(XmlNode node)
			{
				this.node = node;
			}

			internal static MSXML2.IXMLDOMNode Wrap(XmlNode node)
			{
				return node == null ? null : new DomNode(node);
			}

			public MSXML2.IXMLDOMNode SelectSingleNode(string queryString)
			{
				return Wrap(node.SelectSingleNode(queryString));
			}

			public string InnerText
			{
				get { return node.InnerText; }
			}
		}
	}
}
