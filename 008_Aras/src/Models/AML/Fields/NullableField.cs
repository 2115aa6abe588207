/*
 * Text element whose is_null attribute marks an absent value; ToString yields an empty string for
 * such elements whatever text they hold.
 */
using System.Xml.Serialization;

namespace Models.AML.Fields
{
	
	[System.SerializableAttribute()]
	public class NullableField
	{
		[System.Xml.Serialization.XmlAttributeAttribute("is_null")]
        public bool IsNull { get; set; }
		
		[System.Xml.Serialization.XmlTextAttribute()]
		public string Value { get; set; }

        public override string ToString()
        {
            //Return empty because this is nullable
            return IsNull ? "" : Value; 
        }
	}
}
