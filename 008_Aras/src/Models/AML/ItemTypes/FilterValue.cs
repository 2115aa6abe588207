/*
 * Extends a list value with a string read from the filter element.
 */
using System.Xml.Serialization;

namespace Models.AML.ItemTypes
{
	[XmlRoot("Item"), System.SerializableAttribute()]
	public class FilterValue : Value
	{
		#region XML section attributes
		[XmlElement("filter")]
		public string Filter { get; set; }
		#endregion
	}
}
