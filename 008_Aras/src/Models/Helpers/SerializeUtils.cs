/*
 * Converts between XML and model values. GetItemFromAml deserializes an AML string into T with
 * XmlSerializer, and GetFieldTypeName maps a FieldType value to the name it has in XML.
 */
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using Models.AML.Enums;
using System.Diagnostics.CodeAnalysis;

namespace Models.Helpers
{
	[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Utils")]
	public static class SerializeUtils
	{
		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Aml")]
		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "aml")]
		public static T GetItemFromAml<T>(string aml)
		{
			var xs = new XmlSerializer(typeof(T));
			// The XML reader ignores DTDs and has no resolver, so DTD declarations and external
			// references in the input are not processed. Both readers are disposed once
			// deserialization ends.
			using (TextReader reader = new StringReader(aml))
			using (var xmlReader = XmlReader.Create(reader, new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null }))
			{
				return (T)xs.Deserialize(xmlReader);
			}
		}

		public static string GetFieldTypeName(FieldType fieldType)
		{
			var type = fieldType.GetType();
			var fieldInfo = type.GetField(fieldType.ToString("G"));
			// Returns the XmlEnum name when the enum member declares one, otherwise the member
			// name given by ToString("G").
			if (fieldInfo.IsDefined(typeof(XmlEnumAttribute), false)) {
				var enumCustomAttributes = fieldInfo.GetCustomAttributes(typeof(XmlEnumAttribute), false);
				var xmlEnumAttribute = (XmlEnumAttribute)enumCustomAttributes[0];
				return xmlEnumAttribute.Name;
			}

			return fieldType.ToString("G");
		}
		
	}
}
