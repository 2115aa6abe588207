/*
 * Serialization model for an item report entry, adding only a sort order kept as text.
 */
using System;
using System.Xml.Serialization;
using Models.AML.Fields;

namespace Models.AML.ItemTypes
{
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlRootAttribute("Item")]
    public class ItemReport : Item
    {
        [XmlElement("sort_order")]
        public string SortOrder { get; set; }
    }
}
