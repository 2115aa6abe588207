/*
 * Holds one Property's id, name, data type and data source, built from a server Property item by
 * IOM_FromItem. ItemTypeInfo caches these objects and filters them by name.
 */
using System;

namespace Aras.Client.Controls
{
	internal class PropertyInfo
	{
		protected string m_name;
		protected string m_type;
		/// <summary>
		/// Keeps this empty default when the three-argument constructor is used.
		/// </summary>
		protected string m_id = "";
		protected string m_data_source;

		protected PropertyInfo(string id, string name, string type, string data_source)
		{
			m_id = id;
			m_name = name;
			m_type = type;
			m_data_source = data_source;
		}

		protected PropertyInfo(string name, string type, string data_source)
		{
			m_name = name;
			m_type = type;
			m_data_source = data_source;
		}

		public string Name
		{
			get { return m_name; }
		}

		public string DataSource
		{
			get { return m_data_source; }
			// Instances are shared through ItemTypeInfo's cache, so a change here is seen by every
			// later lookup.
			set { m_data_source = value; }
		}

		public string Id
		{
			get { return m_id; }
		}

		public string Type
		{
			get { return m_type; }
		}

		public static PropertyInfo IOM_FromItem(Aras.IOM.Item property)
		{
			if (property == null)
			{
				throw new ArgumentNullException("property");
			}
			else if (property.isError())
			{
				throw new ArgumentException("Must be valid Property", "property");
			}
			else if (property.getType() != "Property")
			{
				throw new ArgumentException("Must be Property", "property");
			}
			// data_source is taken from the attribute named "name" on the data_source element, not
			// from the element's value.
			return new PropertyInfo(property.getProperty("id"), property.getProperty("name"), property.getProperty("data_type"), property.getPropertyAttribute("data_source", "name"));
		}
	}
}
