/*
 * Holds one item node together with its config id and item type id.
 */
using System.Xml.XPath;
using System.Xml.Xsl;

using Aras.IOM;
using Aras.Server;
using Aras.Server.Core;

using System.Xml;


namespace Aras.Server.SSVC
{
	internal class SingleItem
	{

		internal string ConfigId { get; set; }
		internal string ItemTypeId { get; set; }
		internal XmlNode Item { get; set; }
	}
}
