/*
 * Maps an AML Item element for a view. Its related_id refers to a Form, its role is an untyped
 * item reference, and sort_order is read as an int.
 */
using System;
using Models.AML.Fields;
using System.Xml.Serialization;


namespace Models.AML.ItemTypes
{
    [Serializable, XmlRoot("Item")]
    public class View : Item
    {
        [XmlElement("display_priority")]
        public NullableField DisplayPriority { get; set; }
        [XmlElement("form_classification")]
        public NullableField FormClassification { get; set; }
        [XmlElement("related_id")]
        public ItemField<Form> RelatedId { get; set; }
        [XmlElement("role")]
        public ItemField<Item> Role { get; set; }
        [XmlElement("sort_order")]
        public int SortOrder { get; set; }
    }
}
