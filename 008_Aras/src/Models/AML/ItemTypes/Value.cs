/*
 * Adds sort_order and value elements to Item; C# forbids a member named Value inside Value.
 */
using System.Xml.Serialization;

namespace Models.AML.ItemTypes
{
	[XmlRoot("Item"), System.SerializableAttribute()]
	public class Value : Item
	{
		#region XML section attributes
		[XmlElement("sort_order")]
		public string SortOrder { get; set; }

		[XmlElement("value")]
		public string ValueField { get; set; }
		#endregion
	}
}
