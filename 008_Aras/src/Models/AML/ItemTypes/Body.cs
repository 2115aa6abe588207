/*
 * Serialization model for a body item carrying four background settings, each held as a nullable
 * text field.
 */
using System;
using System.Xml.Serialization;
using Models.AML.Fields;

namespace Models.AML.ItemTypes
{
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlRootAttribute("Item")]
	public class Body : Item
    {
        /// <summary>
        /// Presets every background field as null. A new Body therefore serializes is_null="true"
        /// elements, and deserializing leaves any element missing from the XML in that null state
        /// rather than as a null reference.
        /// </summary>
        public Body ()
        {
            BGAttach = new NullableField()
            {
                IsNull = true
            };
            
            BGColor = new NullableField()
            {
                IsNull = true
            }; 

            BGImage = new NullableField()
            {
                IsNull = true
            };

            BGRepeat = new NullableField()
            {
                IsNull = true
            };
        }
        [XmlElement("bg_attach")]
        public NullableField BGAttach { get; set; }
        [XmlElement("bg_color")]
        public NullableField BGColor { get; set; }
        [XmlElement("bg_image")]
        public NullableField BGImage { get; set; }
        [XmlElement("bg_repeat")]
        public NullableField BGRepeat { get; set; }
    }
}
