/*
 * Plain data holder for a markup holder: its id, config id, keyed name, item type name and
 * version, plus a file node and a reference string.
 */
using System;
using System.Xml;

namespace Aras.Server.SSVC
{
    public class MarkupHolder
    {
        public String MarkupHolderId { get; set; }
        public String MarkupHolderConfigId { get; set; }
        public String MarkupHolderKeyedName { get; set; }
        public String MarkupHolderItemTypeName { get; set; }
        public String MarkupHolderVersion { get; set; }
        public XmlNode FileNode;
        public string Reference;
    }
}
