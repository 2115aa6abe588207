using System;
using System.Collections.Generic;
using System.Reflection;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using Models.AML.Enums;

namespace Models.AML.ItemTypes
{
	/// <summary>
	/// The Relationships element of an item: each child Item is read as the class named by its type
	/// attribute (type "Form Event" gives FormEvent, "Field" gives Field), or as a plain Item when
	/// no class has that name.
	/// </summary>
	[System.SerializableAttribute()]
	public class Relationships<T> : IXmlSerializable where T : Item
	{
		private static readonly Dictionary<string, XmlSerializer> Serializers = CreateSerializers();

		public Relationships()
		{
			Items = new List<T>();
		}

		public List<T> Items { get; set; }

		private static Dictionary<string, XmlSerializer> CreateSerializers()
		{
			var result = new Dictionary<string, XmlSerializer>();
			foreach (FieldInfo member in typeof(ItemNodeType).GetFields(BindingFlags.Public | BindingFlags.Static))
			{
				var xmlEnum = (XmlEnumAttribute)Attribute.GetCustomAttribute(member, typeof(XmlEnumAttribute));
				Type itemType = typeof(Item).Assembly.GetType(typeof(Item).Namespace + "." + member.Name);
				if (xmlEnum != null && itemType != null && typeof(T).IsAssignableFrom(itemType))
					result[xmlEnum.Name] = new XmlSerializer(itemType);
			}
			return result;
		}

		public XmlSchema GetSchema()
		{
			return null;
		}

		public void ReadXml(XmlReader reader)
		{
			bool isEmpty = reader.IsEmptyElement;
			reader.ReadStartElement();
			if (isEmpty)
				return;
			while (reader.MoveToContent() == XmlNodeType.Element)
			{
				if (reader.LocalName == "Item")
				{
					XmlSerializer serializer;
					if (!Serializers.TryGetValue(reader.GetAttribute("type") ?? string.Empty, out serializer))
						serializer = new XmlSerializer(typeof(T));
					Items.Add((T)serializer.Deserialize(reader));
				}
				else
				{
					reader.Skip();
				}
			}
			reader.ReadEndElement();
		}

		public void WriteXml(XmlWriter writer)
		{
			foreach (T item in Items)
				new XmlSerializer(item.GetType()).Serialize(writer, item);
		}
	}
}
