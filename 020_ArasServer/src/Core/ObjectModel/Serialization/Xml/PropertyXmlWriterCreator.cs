/*
 * Maps a property's value type to the writer that serializes it to XML. The static constructor
 * fills the table once before first use. Create looks up property.PropertyType by exact type and
 * falls back to the default writer for any type not listed. The same writer instances are returned
 * on every call and shared by all callers.
 */
using System;
using System.Collections.Generic;
using Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml
{
	internal sealed class PropertyXmlWriterCreator
	{
		/// <summary>
		/// No instances are created; all access goes through the static Create.
		/// </summary>
		private PropertyXmlWriterCreator()
		{
		}

		static PropertyXmlWriterCreator()
		{
			Init();
		}

		/// <summary>
		/// Keys are exact types, so the nullable and non-nullable forms each need their own entry.
		/// For example, long or long? would get the default writer.
		/// </summary>
		private static Dictionary<Type, IPropertyXmlWriter> _dic;
		private static IPropertyXmlWriter _default;

		private static void Init()
		{
			// Dictionary.Add throws on a repeated key, so each type can appear only once here.
			_dic = new Dictionary<Type, IPropertyXmlWriter>();

			_dic.Add(typeof(bool?), new PropertyBooleanXmlWriter());
			_dic.Add(typeof(bool), new PropertyBooleanXmlWriter());

			_dic.Add(typeof(DateTime?), new PropertyDateTimeXmlWriter());
			_dic.Add(typeof(DateTime), new PropertyDateTimeXmlWriter());

			_dic.Add(typeof(Decimal?), new PropertyDecimalXmlWriter());
			_dic.Add(typeof(Decimal), new PropertyDecimalXmlWriter());

			_dic.Add(typeof(Double?), new PropertyFloatXmlWriter());
			_dic.Add(typeof(Double), new PropertyFloatXmlWriter());

			_dic.Add(typeof(int?), new PropertyIntegerXmlWriter());
			_dic.Add(typeof(int), new PropertyIntegerXmlWriter());

			_dic.Add(typeof(ItemObject), new PropertyItemObjectXmlWriter());

			_dic.Add(typeof(InnovatorTypes.MultilingualString?), new PropertyMultilingualStringXmlWriter());
			_dic.Add(typeof(InnovatorTypes.MultilingualString), new PropertyMultilingualStringXmlWriter());

			_dic.Add(typeof(InnovatorTypes.MultiValueList<string>?), new PropertyMultiValueListXmlWriter());
			_dic.Add(typeof(InnovatorTypes.MultiValueList<System.Xml.Linq.XElement>?), new PropertyMultiValueListXmlWriter());
			_dic.Add(typeof(InnovatorTypes.MultiValueList<string>), new PropertyMultiValueListXmlWriter());
			_dic.Add(typeof(InnovatorTypes.MultiValueList<System.Xml.Linq.XElement>), new PropertyMultiValueListXmlWriter());

			_dic.Add(typeof(System.Drawing.Color?), new PropertyColorXmlWriter());
			_dic.Add(typeof(System.Drawing.Color), new PropertyColorXmlWriter());

			_default = new PropertyDefaultXmlWriter();
		}

		private static IPropertyXmlWriter GetWriterByType(Type type)
		{
			IPropertyXmlWriter result = null;
			if (!_dic.TryGetValue(type, out result))
			{
				result = _default;
			}
			return result;
		}

		public static IPropertyXmlWriter Create(IProperty property)
		{
			Type type = property.PropertyType;
			return GetWriterByType(type);
		}
	}
}
