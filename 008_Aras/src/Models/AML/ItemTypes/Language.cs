/*
 * Adds code, collation, direction and suffix elements to Item; the controllers cast AllLanguages
 * relationship items to this type.
 */
using System.Xml.Serialization;
using Models.AML.Fields;

namespace Models.AML.ItemTypes
{
	[XmlRoot("Item"), System.SerializableAttribute()]
	public class Language : Item
	{
        [XmlElement("code")]
        public string Code { get; set; }

        [XmlElement("collation")]
        public string Collation { get; set; }

        [XmlElement("direction")]
        public NullableField Direction { get; set; }

        [XmlElement("suffix")]
        public NullableField Suffix { get; set; }
	}
}
