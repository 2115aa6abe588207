/*
 * Serialization model tying a field event to a related Method item; sort_order is parsed as an
 * int, so non-numeric text fails deserialization.
 */
using System;
using System.Xml.Serialization;
using Models.AML.Fields;

namespace Models.AML.ItemTypes
{
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlRootAttribute("Item")]
	public class FieldEvent : Item
	{
		[XmlElement("field_event")]
		public string Event { get; set; }
		
		[XmlElement("related_id")]
		public ItemField<Method> RelatedId { get; set; }
		
		[XmlElement("sort_order")]
		public int SortOrder { get; set; }
	}
}
