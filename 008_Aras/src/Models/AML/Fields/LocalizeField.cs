/*
 * Nullable text field that also carries an xml:lang attribute naming its language.
 */
using System;
using System.Xml.Serialization;

namespace Models.AML.Fields
{
	[System.SerializableAttribute()]
	public class LocalizeField : NullableField
	{
		
		[System.Xml.Serialization.XmlAttributeAttribute("xml:lang")]
		public string Lang { get; set; } 
	}
}
