/*
 * XML serialization model for an item property that refers to another item. Attributes carry the
 * reference's keyed_name, type, name and origPermission, the text content carries the value, and a
 * nested Item element, when present, is read as an instance of T.
 */
using System.Diagnostics.CodeAnalysis;
using System.Xml.Serialization;
using Models.AML.Enums;
using Models.AML.ItemTypes;

namespace Models.AML.Fields
{
	
	[System.SerializableAttribute()]
	public class ItemField<T> where T: Item
	{
		[XmlAttribute("keyed_name")]
		public string KeyedName { get; set; }
		[XmlAttribute("type")]
		public ItemNodeType NodeType { get; set; }
		[XmlAttribute("name")]
		public string Name { get; set; }

		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Orig")]
		[XmlAttribute("origPermission")]
        public string OrigPermission { get; set; }

		[XmlText()]
		public string Value { get; set; }
		
		[System.Xml.Serialization.XmlElementAttribute("Item")]
		public T Item { get; set; }
	}
    
}
