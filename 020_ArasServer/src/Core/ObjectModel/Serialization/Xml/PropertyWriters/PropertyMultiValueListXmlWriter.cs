/*
 * Writes a multi-value list property. A list of strings becomes one comma-joined text value, and a
 * list of XElement is written as child elements in order. A nullable property with no value gives
 * an empty element with is_null="1".
 */
using System;
using System.Linq;
using System.Xml;
using Aras.Server.Core.ObjectModel.Generic;
using Aras.Server.Core.ObjectModel.InnovatorTypes;
using System.Xml.Linq;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
	internal class PropertyMultiValueListXmlWriter : IPropertyXmlWriter
	{
		#region IPropertyXmlWriter Members

		public void Write(XmlWriter xmlWriter, string propertyName, IProperty property)
		{
			xmlWriter.WriteStartElement(propertyName);

			// The element type is found by reflection on the property's runtime generic type. For
			// Property<MultiValueList<string>?> the argument is Nullable<...>, which is unwrapped
			// twice to reach string; for Property<MultiValueList<string>> one step is enough.
			Type argType = property.GetType().GetGenericArguments()[0];
			Type t = null;

			if (argType.IsGenericType && ReferenceEquals(argType.GetGenericTypeDefinition(), typeof(Nullable<>)))
			{
				t = argType.GetGenericArguments()[0].GetGenericArguments()[0];
			}
			else
			{
				t = argType.GetGenericArguments()[0];
			}

			// Any element type other than string takes the XElement branch.
			if (typeof(string) == t)
			{
				if (property.IsNullable)
				{
					var value = (Property<MultiValueList<string>?>)property;
					if (value.Value != null)
					{
						// For example, the list "a", "b" is written as the text a,b.
						string tmp = string.Join(",", value.Value.Value);
						xmlWriter.WriteString(tmp);
					}
					else
					{
						xmlWriter.WriteStartAttribute("is_null");
						xmlWriter.WriteValue("1");
						xmlWriter.WriteEndAttribute();
					}
				}
				else
				{
					var value = (Property<MultiValueList<string>>)property;
					string tmp = string.Join(",", value.Value);
					xmlWriter.WriteString(tmp);
				}
			}
			else
				if (property.IsNullable)
				{
					var value = (Property<MultiValueList<XElement>?>)property;
					if (value.Value != null)
					{
						foreach (var el in value.Value.Value)
						{
							el.WriteTo(xmlWriter);
						}
					}
					else
					{
						xmlWriter.WriteStartAttribute("is_null");
						xmlWriter.WriteValue("1");
						xmlWriter.WriteEndAttribute();
					}
				}
				else
				{
					var value = (Property<MultiValueList<XElement>>)property;

					foreach (var el in value.Value)
					{
						el.WriteTo(xmlWriter);
					}

				}

			xmlWriter.WriteEndElement();
		}

		#endregion
	}
}
