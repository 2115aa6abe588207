/*
 * Maps an AML Item element that describes a report: its query, stylesheet, location and target as
 * plain strings, and its method as an ItemField typed to Method.
 */
using System;
using Models.AML.Fields;
using System.Xml.Serialization;


namespace Models.AML.ItemTypes
{
    [Serializable, XmlRoot("Item")]
    public class Report : Item
    {
        [XmlElement("description")]
        public NullableField Description { get; set; }
        [XmlElement("location")]
        public string Location { get; set; }
        [XmlElement("method")]
        public ItemField<Method> Method { get; set; }
        [XmlElement("report_query")]
        public string ReportQuery { get; set; }
        [XmlElement("target")]
        public string Target { get; set; }
        [XmlElement("xsl_stylesheet")]
        public string XslStyleSheet { get; set; }
    }
}
