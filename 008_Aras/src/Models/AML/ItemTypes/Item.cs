/*
 * Maps an AML Item element through XmlSerializer, with type, typeId and id attributes and child
 * elements; Language and Value extend it.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Xml.Serialization;
using Models.AML.Enums;
using Models.AML.Fields;

namespace Models.AML.ItemTypes
{
	[XmlRoot("Item"), System.SerializableAttribute()]
	public class Item
	{
		public Item()
		{
			// XmlSerializer runs this constructor and then sets only the elements present. A
			// missing Relationships element therefore leaves an empty list and a missing css
			// leaves an IsNull field, so callers read Relationships.Items without a null check.
			Relationships = new Relationships<Item> {Items = new List<Item>()};
            Css = new NullableField { IsNull = true };
		}

		#region XML section attributes

		[XmlAttribute("type")]
		[SuppressMessage("Microsoft.Naming", "CA1721:PropertyNamesShouldNotMatchGetMethods")]
		public ItemNodeType Type { get; set; }

		[XmlAttribute("typeId")]
		public string TypeId { get; set; }

		[XmlAttribute("id")]
		public string Id { get; set; }

		[XmlElement("core")]
		public bool Core { get; set; }

		[XmlElement("name")]
		public string Name { get; set; }

		[XmlElement("keyed_name")]
		public string KeyedName { get; set; }

        [XmlElement("css")]
        public NullableField Css { get; set; }

		[XmlElement("source_id")]
		public ItemField<Item> SourceId { get; set; }

		[XmlElement("label")]
		public LocalizeField Label { get; set; }

		[XmlElement("Relationships")]
		public Relationships<Item> Relationships { get; set; }
		#endregion

        /// <summary>
        /// With no XML attribute, IsNull maps to an IsNull element, and DefaultValue(false) makes
        /// XmlSerializer omit it when false.
        /// </summary>
        [DefaultValue(false)]
        public bool IsNull { get; set; }
	}
}
