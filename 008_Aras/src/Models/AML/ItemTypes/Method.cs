/*
 * Serialization model for a method item: its source code and type as strings, comments as a
 * nullable field left null when absent, and a reference to who may execute it.
 */
using Models.AML.Fields;
using System.Xml.Serialization;

namespace Models.AML.ItemTypes
{
	
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlRootAttribute("Item")]
	public class Method : Item
	{
		[XmlElement("comments")]
		public NullableField Comments { get; set; }
		
		[XmlElement("execution_allowed_to")]
		public ItemField<Item> ExecutionAllowedTo { get; set; }
		
		[XmlElement("method_code")]
		public string MethodCode { get; set; }
		
		[XmlElement("method_type")]
		public string MethodType { get; set; }
	}
}
