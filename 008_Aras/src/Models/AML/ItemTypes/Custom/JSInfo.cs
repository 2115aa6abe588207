/*
 * Serialization model for a js_info element: a flat set of strings and flags describing a form,
 * its item type, language, mode and browser, plus the database name and scripts URL.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Web;
using System.Xml;
using System.Xml.Serialization;
using Aras.Client.Core;
using Aras.Web.Configuration;
using Models.AML.Fields;

namespace Models.AML.ItemTypes.Custom
{
    [System.SerializableAttribute()]
	[System.Xml.Serialization.XmlRootAttribute("js_info")]
	public class JSInfo : Item
	{
		[XmlElement("database")]
        [SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "DataBase")]
		public string DataBase { get; set; }
		[XmlElement("scripts_url")]
        [SuppressMessage("Microsoft.Design", "CA1056:UriPropertiesShouldNotBeStrings")]
		public string ScriptsUrl { get; set; }

		[XmlElement("formId")]
		public string FormId { get; set; }
		[XmlElement("itemTypeId")]
		public string ItemTypeId { get; set; }
		/// <summary>
		/// Dates are kept as raw strings, so they pass through without any date parsing or
		/// reformatting.
		/// </summary>
		[XmlElement("itemTypeLastModifiedDate")]
		public string ItemTypeLastModifiedDate { get; set; }
		[XmlElement("languageCode")]
		public string LanguageCode { get; set; }
		[XmlElement("formLastModifiedDate")]
		public string FormLastModifiedDate { get; set; }
		[XmlElement("mode")]
		public string Mode { get; set; }
		/// <summary>
		/// Bool elements accept only xsd:boolean text (true, false, 1 or 0); any other value fails
		/// deserialization.
		/// </summary>
		[XmlElement("isTemp")]
		public bool IsTemp { get; set; }
		[XmlElement("isLockedByUser")]
		public bool IsLockedByUser { get; set; }
		[XmlElement("browserCode")]
		public string BrowserCode { get; set; }
	}
}
