/*
 * Caches one named variable row. Create runs a lookup by name against the variable table. When a
 * row is found, its id, name, value and latest timestamp are used. When none is found, the
 * variable named "CorporateTimeZone" gets a fixed fallback, and any other name keeps the caller's
 * id and name with a null value. ToXml and ToAml then write the same data as attributes or as
 * child elements.
 */
using System;
using System.Xml;
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class VarInfo : ICacheable
    {
        private const string _varTableName = "VARIABLE";
        private const string _fetchVarSql = @"SELECT [ID], [NAME], [VALUE], [CREATED_ON], [MODIFIED_ON] FROM {variable-table-name} WHERE [NAME]=@name";

        private string _id;
        private string _name;
        private string _value;

        /// <summary>
        /// Actual starts as created_on and moves to modified_on only when that is present and
        /// later. For example, created 10:00 and modified 12:00 gives 12:00.
        /// </summary>
        private VarInfo(IInnovatorDataSet rs) : this(Conversions.ToString(rs["id", ""]), Conversions.ToString(rs["name", ""]), Conversions.ToString(rs["value", ""]))
        {
            Actual = (DateTime)rs["created_on"];
            object modified_on = rs["modified_on"];
            if (modified_on != DBNull.Value && (DateTime)modified_on > Actual)
            {
                Actual = (DateTime)modified_on;
            }
        }

        private VarInfo(string id, string name, string value)
        {
            _id = id;
            _name = name;
            _value = value;
        }

        internal DateTime Actual { get; set; }

        internal string Name { get { return _name; } }

        internal string Value { get { return _value; } }

        internal static VarInfo Create(string name, string id, IInnovatorDatabase connection)
        {
            // Returns null, not an empty instance, when no connection is supplied.
            if (connection == null)
            {
                return null;
            }

            string sql = _fetchVarSql.Replace("{variable-table-name}", connection.GetTableName(_varTableName));

            // Default result. The id and name come from the caller and the value is null.
            VarInfo info = new VarInfo(id, name, null);
            InnovatorDBCommandParameterCollection commandParameters = new InnovatorDBCommandParameterCollection();
            commandParameters.Add("@name", InnovatorDataType.string_, name);
            var rs = connection.ExecuteSelectCommand(sql, commandParameters);
            if (!rs.Eof)
            {
                // A found row replaces the default completely, including the id, which now comes
                // from the database.
                info = new VarInfo(rs);
            }
            else
            {
                // Only this exact name, compared ordinally, gets a built-in id and value when no
                // row exists.
                if (string.Equals(name, "CorporateTimeZone", StringComparison.Ordinal))
                {
                    info = new VarInfo("679A68AF3B5C404FB5991EC619689ABC", "CorporateTimeZone", "UNDEFINED_TIMEZONE_NAME");
                }
            }

            return info;
        }

        /// <summary>
        /// Writes name and value as attributes of a single Item element.
        /// </summary>
        internal XmlElement ToXml(XmlDocument dom)
        {
            XmlElement itemNd;

            itemNd = dom.CreateElement("Item");
            itemNd.SetAttribute("type", "Variable");
            itemNd.SetAttribute("id", _id);
            itemNd.SetAttribute("name", _name);
            itemNd.SetAttribute("value", _value);

            return itemNd;
        }

        /// <summary>
        /// Writes name and value as child elements, with the id and type as attributes.
        /// </summary>
        internal XmlElement ToAml(XmlDocument dom)
        {
            XmlElement itemNd;
            XmlElement nameNd;
            XmlElement valueNd;

            itemNd = dom.CreateElement("Item");
            itemNd.SetAttribute("type", "Variable");
            itemNd.SetAttribute("id", _id);

            nameNd = dom.CreateElement("name");
            nameNd.InnerText = _name;
            itemNd.AppendChild(nameNd);

            valueNd = dom.CreateElement("value");
            valueNd.InnerText = _value;
            itemNd.AppendChild(valueNd);

            return itemNd;
        }

        public string[] GetGuidsItemDependsOn()
        {
            return new string[] { _id };
        }
    }
}
