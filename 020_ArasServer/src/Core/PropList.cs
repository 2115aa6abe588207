/*
 * Loads schema metadata from the database and holds it as serializable snapshots: the properties
 * of one item, relationship types, a sequence, the server events of one item and the enabled
 * handlers of one system event. Each holder is filled once, by a constructor or a static Create
 * that runs a parameterized select and walks the rows with Eof/MoveNext. After that it exposes
 * only read accessors. The list classes also turn their entries into XML "Item" elements and,
 * through ICacheable, report the ids they were built from. Once a holder is filled it does not
 * touch the database again, except RelationshipTypeInfo.SourceItemTypes, which queries on demand.
 */
using System;
using System.Xml;
using System.Data;
using System.Collections;
using System.Collections.Generic;
namespace Aras.Server.Core
{
	/// <summary>
	/// Ordered property metadata for one source item, filled entirely by the constructor; nothing
	/// adds or removes entries afterwards.
	/// </summary>
	[Serializable()]
    class PropertiesList : Aras.IOME.ICacheable
	{
		/// <summary>
		/// Base properties come first, in the order the query returns them, followed by one entry
		/// per translation of each multilingual property, so an index into this list depends on
		/// that layout.
		/// </summary>
		private List<PropertyInfo> _propertiesList = new List<PropertyInfo>();

		/// <summary>
		/// Valid indexes run from 0 to Count-1; anything else throws from the underlying List.
		/// </summary>
		public PropertyInfo this[int index]
		{
			get
			{
				return (PropertyInfo)(this._propertiesList[index]);
			}
		}

		internal int Count
		{
			get
			{
				return _propertiesList.Count;
			}
		}

		/// <summary>
		/// Runs one select for rows whose SOURCE_ID equals sourceId and builds one typed
		/// PropertyInfo per row. It then appends translation entries, so Count can exceed the row
		/// count.
		/// </summary>
		internal PropertiesList(string sourceId, IInnovatorDatabase connection)
		{
			// The where clause carries only the @id placeholder; the value is bound as a parameter
			// two lines below rather than concatenated into the SQL.
			string sql = PropertyInfo.SqlToGetFromDb(connection, "SOURCE_ID = @id");
            InnovatorDBCommandParameterCollection pars = new InnovatorDBCommandParameterCollection();
            pars.Add("@id", InnovatorDataType.item_, sourceId);
			IInnovatorDataSet rs = connection.ExecuteSelectCommand(sql, pars);
            // RowsNumber is only a capacity hint here; just the ml_string rows are added to this
            // side list.
            List<PropertyInfo> multilingualProps = new List<PropertyInfo>(rs.RowsNumber);
			while (!rs.Eof)
			{
                PropertyInfo prop = null;
                // The data_type text picks the subclass; a type not named in the switch falls
                // through to the generic PropertyInfo.Create factory.
                InnovatorDataType enumType = DataTypesConverter.StringToInnDataTypes(Convert.ToString(rs["data_type"]));
                switch (enumType)
                {
                    case InnovatorDataType.ml_string_:
                        prop = new MultiLingualStringPropertyInfo(rs);
                        // Multilingual properties are also set aside so their translations can be
                        // appended after every base row. This keeps all base properties contiguous
                        // at the front.
                        multilingualProps.Add(prop);
                        break;
                    case InnovatorDataType.date_:
                        prop = new DatePropertyInfo(rs);
                        break;
                    case InnovatorDataType.formatted_text_:
                        prop = new FormattedTextPropertyInfo(rs);
                        break;
                    case InnovatorDataType.item_:
                        // Item-typed properties are built through a factory on ItemPropertyInfo
                        // rather than a direct constructor, so the concrete type may differ from
                        // row to row.
                        prop = ItemPropertyInfo.CreateDependentOnName(rs);
                        break;
                    case InnovatorDataType.string_:
                        prop = new TextPropertyInfo(rs);
                        break;
                    case InnovatorDataType.integer_:
                        prop = new IntegerPropertyInfo(rs);
                        break;
                    case InnovatorDataType.float_:
                        prop = new FloatPropertyInfo(rs);
                        break;
                    case InnovatorDataType.decimal_:
                        prop = new DecimalPropertyInfo(rs);
                        break;
                    case InnovatorDataType.boolean_:
                        prop = new BooleanPropertyInfo(rs);
                        break;
                    case InnovatorDataType.federated_:
                        prop = new FederatedPropertyInfo(rs);
                        break;
                    case InnovatorDataType.foreign_:
                        prop = new ForeignPropertyInfo(rs);
                        break;
                    default:
                        prop = PropertyInfo.Create(rs);
                        break;
                }
				this._propertiesList.Add(prop);
				// Advancing is required for the Eof test to ever end the loop.
				rs.MoveNext();
			}
            // Example: rows A (string), B (ml_string) and C (ml_string), where B has two
            // translations and C has one, give the order A, B, C, B-t1, B-t2, C-t1 and a Count of
            // 6.
            for (int mlpropsNmb = 0; mlpropsNmb <= multilingualProps.Count - 1; mlpropsNmb++)
            {
                PropertyInfo multilingualProp = multilingualProps[mlpropsNmb];
                // Translations are fetched through I18NHelper by property name and sourceId, not
                // through the connection passed to this constructor.
                PropertyTranslationsList translations = I18NHelper.GetTranslationsList4Property(multilingualProp.Name, sourceId);
                for (int translationNmb = 0; translationNmb <= translations.Count - 1; translationNmb++)
                {
                    // Each translation entry is built from the translation and its base property,
                    // which it pairs with.
                    this._propertiesList.Add(new PropertyInfo(translations[translationNmb], multilingualProp));
                }
            }
		}

		/// <summary>
		/// Produces one XmlElement per property in list order, passing the same freshly created
		/// document to every ToXml call.
		/// </summary>
		internal ArrayList ToArrayList()
		{
			ArrayList al = new ArrayList(this._propertiesList.Count);
			XmlDocument dom = XML.CreateNewXMLDocument();
			for (int i = 0; i <= this._propertiesList.Count - 1; i++)
			{
				al.Add(this._propertiesList[i].ToXml(dom));
			}
			return al;
		}

		/// <summary>
		/// Emits thirteen ids per property in a fixed order, with no de-duplication, so an id
		/// shared by several properties appears several times and empty values are kept as they
		/// are.
		/// </summary>
		public string[] GetGuidsItemDependsOn()
        {
            List<string> ids = new List<string>(12*this._propertiesList.Count);
            PropertyInfo prop = null;
            for (int indexProp = 0; indexProp <= this._propertiesList.Count - 1; indexProp++)
            {
                prop = this._propertiesList[indexProp]; 
                ids.Add(prop.Source_id);
                ids.Add(prop.Permission_id);
                ids.Add(prop.Id);
                ids.Add(prop.Created_by_id);
                ids.Add(prop.Current_state);
                ids.Add(prop.Managed_by_id);
                ids.Add(prop.Team_id);
                ids.Add(prop.Owned_by_id);
                ids.Add(prop.Related_id);
                ids.Add(prop.Modified_by_id);
                ids.Add(prop.Config_id);
                ids.Add(prop.Locked_by_id);
                ids.Add(prop.Lang_id);
            }
            return ids.ToArray();
        }
	}

    /// <summary>
    /// Immutable snapshot of one row from the RelTypesList.Create query, plus a lazily filled list
    /// of source item types.
    /// </summary>
    [Serializable()]
    class RelationshipTypeInfo : Aras.IOME.ICacheable
    {
        private const string strTrue = "1";
        private const string strFalse = "0";

		private bool _use_src_access;
		private bool _related_is_dependent;
		private bool _is_list_type;
		private bool _auto_search;
		private bool _hide_in_all;
		private bool _UpdateParentOnDelete;
		private int _min_occurs;
		private int _max_occurs;
		private int _default_page_size;
		private int _sort_order;
		/// <summary>
		/// These flags pair with the four int fields: a database NULL is stored as 0, and the flag
		/// records that it was NULL so ToXml can omit the attribute.
		/// </summary>
		private bool _min_occursIsNull;
		private bool _max_occursIsNull;
		private bool _default_page_sizeIsNull;
		private bool _sort_orderIsNull;
		private string _itemtype_name;
		private string _instance_data;
		private string _parent_itemtype_name;
		private string _parent_instance_data;
		private string _related_itemtype_name;
		private string _related_instance_data;
		private string _name;
		private string _relationship_id;
		private string _label;
		private string _id;
		private string _source_id;
		private string _related_id;
		private string _behavior;
		private string _grid_view;

        /// <summary>
        /// Filled on first need by SourceItemTypes and reused afterwards; it stays null until then.
        /// </summary>
        private IList<string> _source_itemtypes;

        /// <summary>
        /// Reads only the current row and never advances the data set; the caller moves to the next
        /// row. String columns default to "" and boolean columns to false. The int columns are read
        /// without a default so that DBNull reaches SetIntegerValue.
        /// </summary>
        internal RelationshipTypeInfo(IInnovatorDataSet rs)
        {
            _itemtype_name = Convert.ToString(rs["itemtype_name", ""]);
            _instance_data = Convert.ToString(rs["instance_data", ""]);
            _parent_itemtype_name = Convert.ToString(rs["parent_itemtype_name", ""]);
            _parent_instance_data = Convert.ToString(rs["parent_instance_data", ""]);
            _related_itemtype_name = Convert.ToString(rs["related_itemtype_name", ""]);
            _related_instance_data = Convert.ToString(rs["related_instance_data", ""]);
            _name = Convert.ToString(rs["name", ""]);
            _relationship_id = Convert.ToString(rs["relationship_id", ""]);
            _label = Convert.ToString(rs["label", ""]);
            _id = Convert.ToString(rs["id", ""]);
            _source_id = Convert.ToString(rs["source_id", ""]);
            _related_id = Convert.ToString(rs["related_id", ""]);
            _behavior = Convert.ToString(rs["behavior", ""]);
            _grid_view = Convert.ToString(rs["grid_view", ""]);

            _use_src_access = Convert.ToBoolean(rs["use_src_access", false]);
            _related_is_dependent = Convert.ToBoolean(rs["related_is_dependent", false]);
            _is_list_type = Convert.ToBoolean(rs["is_list_type", false]);
            _auto_search = Convert.ToBoolean(rs["auto_search", false]);
            _hide_in_all = Convert.ToBoolean(rs["hide_in_all", false]);
            // Depends only on _itemtype_name, so it must run after that field is assigned.
            _UpdateParentOnDelete = SetUpdateParentOnDelete(_itemtype_name);

            // Example: if min_occurs is NULL, Min_occurs becomes 0 and Min_occursIsNull becomes
            // true; a stored 5 gives 5 and false.
            SetIntegerValue(rs["min_occurs"], ref _min_occurs, ref _min_occursIsNull);
            SetIntegerValue(rs["max_occurs"], ref _max_occurs, ref _max_occursIsNull);
            SetIntegerValue(rs["default_page_size"], ref _default_page_size, ref _default_page_sizeIsNull);
            SetIntegerValue(rs["sort_order"], ref _sort_order, ref _sort_orderIsNull);
        }

        internal bool Min_occursIsNull
		{
			get
			{
				return this._min_occursIsNull;
			}
		}

        internal bool Max_occursIsNull
		{
			get
			{
				return this._max_occursIsNull;
			}
		}

		internal bool Sort_orderIsNull
		{
			get
			{
				return this._sort_orderIsNull;
			}
		}

		internal bool UpdateParentOnDelete
		{
			get
			{
				return this._UpdateParentOnDelete;
			}
		}

		internal string Itemtype_name
		{
			get
			{
				return this._itemtype_name;
			}
		}

		internal string Instance_data
		{
			get
			{
				return this._instance_data;
			}
		}

		internal string Parent_itemtype_name
		{
			get
			{
				return this._parent_itemtype_name;
			}
		}

		internal string Parent_instance_data
		{
			get
			{
				return this._parent_instance_data;
			}
		}

		internal string Related_itemtype_name
		{
			get
			{
				return this._related_itemtype_name;
			}
		}

		internal string Related_instance_data
		{
			get
			{
				return this._related_instance_data;
			}
		}

		internal string Name
		{
			get
			{
				return this._name;
			}
		}

		internal string Relationship_id
		{
			get
			{
				return this._relationship_id;
			}
		}

		internal string Label
		{
			get
			{
				return this._label;
			}
		}
		
		internal string Id
		{
			get
			{
				return this._id;
			}
		}

		internal string Source_id
		{
			get
			{
				return this._source_id;
			}
		}

		internal string Related_id
		{
			get
			{
				return this._related_id;
			}
		}

		internal string Behavior
		{
			get
			{
				return this._behavior;
			}
		}

		internal string Grid_view
		{
			get
			{
				return this._grid_view;
			}
		}
		
		internal bool Use_src_access
		{
			get
			{
				return this._use_src_access;
			}
		}

		internal bool Related_is_dependent
		{
			get
			{
				return this._related_is_dependent;
			}
		}

		internal bool Hide_in_all
		{
			get
			{
				return this._hide_in_all;
			}
		}
		
		/// <summary>
		/// A value of 0 is ambiguous; check Min_occursIsNull to tell a NULL column from a real
		/// zero. The same applies to Max_occurs and Sort_order.
		/// </summary>
		internal int Min_occurs
		{
			get
			{
				return this._min_occurs;
			}
		}

		internal int Max_occurs
		{
			get
			{
				return this._max_occurs;
			}
		}

		internal int Sort_order
		{
			get
			{
				return this._sort_order;
			}
		}
		
		/// <summary>
		/// When the relationship type has a fixed source_id, returns a new one-element array on
		/// each call without caching. Otherwise it reads the distinct SOURCE_TYPE values from the
		/// relationship's instance table and caches them in _source_itemtypes.
		/// </summary>
		internal IList<string> SourceItemTypes(IInnovatorDatabase connection)
		{
			if (!(string.IsNullOrEmpty(this.Source_id)))
			{
				return new string[] { this.Source_id };
			}
			// An empty cached list counts as not loaded, so a query that found no rows is repeated
			// on the next call.
			if ((null == this._source_itemtypes) || (this._source_itemtypes.Count == 0))
			{
				this._source_itemtypes = new List<string>();
				// The table comes from instance_data, the relationship item type's storage, which
				// the query text concatenates directly.
				string tableName = connection.GetTableName(this._instance_data);
				string sql = "SELECT DISTINCT [SOURCE_TYPE] FROM " + tableName;
                InnovatorDBCommandParameterCollection parms = new InnovatorDBCommandParameterCollection();
                parms.Add("@table_name", InnovatorDataType.string_, this.Itemtype_name);
				IInnovatorDataSet ds = connection.ExecuteSelectCommand(sql, parms);
				while (!(ds.Eof))
				{
					this._source_itemtypes.Add(Convert.ToString(ds["source_type"]));
					ds.MoveNext();
				}
			}
			// The cached list itself is returned, so changes a caller makes to it persist in this
			// object.
			return this._source_itemtypes;
		}

		/// <summary>
		/// Lowercases the name with the invariant culture and checks it for an exact match against
		/// a fixed set of names. For example, "Grid Event" gives true, while "Grid Events" or a
		/// name with surrounding spaces gives false.
		/// </summary>
		private static bool SetUpdateParentOnDelete(string type)
		{
			string value = type.ToLower(System.Globalization.CultureInfo.InvariantCulture);
			//types which can be allowed to parent items onDelete
			if (value == "grid event")
			{
				return true;
			}
			else if (value == "property")
			{
				return true;
			}
			else if (value == "view")
			{
				return true;
			}
			else if (value == "toc view")
			{
				return true;
			}
			else if (value == "item action")
			{
				return true;
			}
			else if (value == "item report")
			{
				return true;
			}
			else if (value == "client event")
			{
				return true;
			}
			else if (value == "morphae")
			{
				return true;
			}
			else if (value == "relationshiptype")
			{
				return true;
			}
			else if (value == "relationship view")
			{
				return true;
			}
			else if (value == "relationship grid event")
			{
				return true;
			}
			else if (value == "form event")
			{
				return true;
			}
			else if (value == "body")
			{
				return true;
			}
			else if (value == "field")
			{
				return true;
			}
			else if (value == "field event")
			{
				return true;
			}
			else if (value == "value")
			{
				return true;
			}
			else if (value == "filter value")
			{
				return true;
			}
			else
			{
				return false;
			}
		}
		
		/// <summary>
		/// Maps DBNull to (0, true) and any other value to (Convert.ToInt32(value), false); a value
		/// that cannot be converted throws from Convert.
		/// </summary>
		private static void SetIntegerValue(Object value, ref int target, ref bool isNull)
		{
			if (Convert.IsDBNull(value))
			{
				isNull = true;
				target = 0;
			}
			else
			{
				isNull = false;
				target = Convert.ToInt32(value);
			}
		}
		
		/// <summary>
		/// Int attributes are written only when the column was not NULL.
		/// </summary>
		private static void AddAttribute(XmlElement elem, string name, int val, bool isNull)
		{
			if (!isNull)
			{
				elem.SetAttribute(name, Convert.ToString(val));
			}
		}
		/// <summary>
		/// Boolean attributes are always written, as "1" for true and "0" for false.
		/// </summary>
		private static void AddAttribute(XmlElement elem, string name, bool field)
		{
			if (!field)
			{
				elem.SetAttribute(name, "0");
			}
			else
			{
				elem.SetAttribute(name, "1");
			}
		}
		/// <summary>
		/// Only null is skipped; an empty string is still written as an empty attribute.
		/// </summary>
		private static void AddAttribute(XmlElement elem, string name, string val)
		{
			if (val != null)
			{
				elem.SetAttribute(name, val);
			}
		}

		/// <summary>
		/// Attribute names match the column aliases in the RelTypesList.Create query. The string
		/// and boolean attributes are normally all present because the constructor defaults them,
		/// while the four int attributes appear only when the column was non-NULL.
		/// </summary>
		internal XmlElement ToXml(XmlDocument dom)
		{
			XmlElement elem = dom.CreateElement("Item");
			AddAttribute(elem, "itemtype_name", _itemtype_name);
			AddAttribute(elem, "instance_data", _instance_data);
			AddAttribute(elem, "parent_itemtype_name", _parent_itemtype_name);
			AddAttribute(elem, "parent_instance_data", _parent_instance_data);
			AddAttribute(elem, "related_itemtype_name", _related_itemtype_name);
			AddAttribute(elem, "related_instance_data", _related_instance_data);
			AddAttribute(elem, "name", _name);
			AddAttribute(elem, "relationship_id", _relationship_id);
			AddAttribute(elem, "label", _label);
			AddAttribute(elem, "id", _id);
			AddAttribute(elem, "source_id", _source_id);
			AddAttribute(elem, "related_id", _related_id);
			AddAttribute(elem, "behavior", _behavior);
			AddAttribute(elem, "grid_view", _grid_view);
			AddAttribute(elem, "min_occurs", _min_occurs, _min_occursIsNull);
			AddAttribute(elem, "max_occurs", _max_occurs, _max_occursIsNull);
			AddAttribute(elem, "default_page_size", _default_page_size, _default_page_sizeIsNull);
			AddAttribute(elem, "sort_order", _sort_order, _sort_orderIsNull);
			AddAttribute(elem, "use_src_access", _use_src_access);
			AddAttribute(elem, "related_is_dependent", _related_is_dependent);
			AddAttribute(elem, "is_list_type", _is_list_type);
			AddAttribute(elem, "auto_search", _auto_search);
			AddAttribute(elem, "hide_in_all", _hide_in_all);
			return elem;
		}

		/// <summary>
		/// Always returns exactly four ids in this order; RelTypesList.GetGuidsItemDependsOn relies
		/// on that fixed length for its offsets.
		/// </summary>
		public string[] GetGuidsItemDependsOn()
		{
			string[] ids = new string[4];
			ids[0] = this._id;
			ids[1] = this._related_id;
			ids[2] = this._relationship_id;
			ids[3] = this._source_id;
			return ids;
		}
    }

    /// <summary>
    /// Fixed-size array of relationship types; the private constructor makes Create the only way to
    /// build one.
    /// </summary>
    [Serializable()]
    class RelTypesList : Aras.IOME.ICacheable
    {
        private RelationshipTypeInfo[] typesList;

        private RelTypesList(int length)
		{
			this.typesList = new RelationshipTypeInfo[length];
		}

		internal RelationshipTypeInfo this[int index]
		{
			get
			{
				return this.typesList[index];
			}
		}
		
		internal int Count
		{
			get
			{
				return this.typesList.Length;
			}
		}

        /// <summary>
        /// Builds the array from one query. The wherecondition text is inserted into the SQL as is,
        /// and every parameter it references must be supplied in pars.
        /// </summary>
        internal static RelTypesList Create(string wherecondition, InnovatorDBCommandParameterCollection pars , IInnovatorDatabase connection)
		{
            // Placeholders: {0} is the ItemType table and {1} the RelationshipType table; {2} is
            // the caller's condition; {3} and {4} are the localized and default label columns. The
            // LEFT JOINs keep a relationship type even when a referenced item type row is missing,
            // leaving its name columns NULL.
            string sql =
@"SELECT relship_it.name            itemtype_name, 
       relship_it.instance_data   instance_data, 
       relship_it.use_src_access  use_src_access, 
       source_it.name             parent_itemtype_name, 
       source_it.instance_data    parent_instance_data, 
       related_it.name            related_itemtype_name, 
       related_it.instance_data   related_instance_data, 
       related_it.is_dependent    related_is_dependent, 
       rt.name                    name, 
       rt.relationship_id         relationship_id, 
       rt.min_occurs              min_occurs, 
       rt.max_occurs              max_occurs, 
       Isnull(rt.{3}, rt.{4}) label, 
       rt.id                      id, 
       rt.source_id               source_id, 
       rt.related_id              related_id, 
       rt.is_list_type            is_list_type, 
       rt.auto_search             auto_search, 
       rt.default_page_size       default_page_size, 
       rt.behavior                behavior, 
       rt.grid_view               grid_view, 
       rt.hide_in_all             hide_in_all, 
       rt.sort_order 
FROM   {1} rt 
       LEFT JOIN {0} relship_it 
         ON rt.relationship_id = relship_it.id 
       LEFT JOIN {0} source_it 
         ON rt.source_id = source_it.id 
       LEFT JOIN {0} related_it 
         ON rt.related_id = related_it.id 
WHERE  {2} 
ORDER  BY rt.name ";

            // Uses InvariantCulture so the format does not vary with locale; Isnull returns the
            // default-language label when the localized one is NULL.
            sql = string.Format(System.Globalization.CultureInfo.InvariantCulture, sql,
                                connection.GetTableName("ItemType"),
                                connection.GetTableName("RelationshipType"),
                                wherecondition,
                                I18NHelper.GetRealColumnNm("label"),
                                I18NHelper.GetDefaultColumnNm("label"));



			IInnovatorDataSet rs = connection.ExecuteSelectCommand(sql, pars);
			
			// The array length equals RowsNumber and the loop reads exactly that many rows, one
			// element per row in rt.name order.
			RelTypesList list = new RelTypesList(rs.RowsNumber);
			for (int i = 0; i <= rs.RowsNumber - 1; i++)
			{
				list.typesList[i] = new RelationshipTypeInfo(rs);
				rs.MoveNext();
			}
			return list;
			
		}


        /// <summary>
        /// Returns a new List whose elements are the same RelationshipTypeInfo instances, so only
        /// the list, not the entries, is independent.
        /// </summary>
        internal List<RelationshipTypeInfo> ToListOfRelTypeInfo()
        {
            return new List<RelationshipTypeInfo>(typesList);
        }
		        
        /// <summary>
        /// Creates one element per relationship type in array order, all through a single new
        /// document.
        /// </summary>
        internal ArrayList ToArrayListOfXmlElements()
		{
			ArrayList alist = new ArrayList(this.typesList.Length);
			XmlDocument dom = XML.CreateNewXMLDocument();
			for (int i = 0; i <= this.typesList.Length - 1; i++)
			{
				alist.Add(this.typesList[i].ToXml(dom));
			}
			return alist;
		}

		/// <summary>
		/// Each type contributes four ids at offset index*4. Example: three types give a 12-slot
		/// array, and the third type fills slots 8 to 11.
		/// </summary>
		public string[] GetGuidsItemDependsOn()
		{
			string[] ids = new string[4 * typesList.Length];
			for (int indexRelType = 0; indexRelType <= typesList.Length - 1; indexRelType++)
			{
				string[] currRelTypeIds = typesList[indexRelType].GetGuidsItemDependsOn();
				currRelTypeIds.CopyTo(ids, indexRelType * currRelTypeIds.Length);
			}
			return ids;
		}
    }

    /// <summary>
    /// Keeps only the id and keyed name of one Sequence item.
    /// </summary>
    [Serializable()]
    class SequenceInfo : Aras.IOME.ICacheable
    {
        private string _id;
        private string _keyedName;

        /// <summary>
        /// Reads whichever row the data set is positioned on, which for a fresh result is the
        /// first.
        /// </summary>
        private SequenceInfo(IInnovatorDataSet rs)
        {
            _id = Convert.ToString(rs["id", ""]);
            _keyedName = Convert.ToString(rs["keyed_name", ""]);
        }

        internal string KeyedName
        {
            get
            {
                return this._keyedName;
            }
        }

        /// <summary>
        /// Gets the Sequence item type from the call context's cache, then loads id, name and
        /// keyed_name for the given id and wraps the first row.
        /// </summary>
        internal static SequenceInfo Create(CallContext cco, string id, IInnovatorDatabase connection)
        {
            ItemTypeInfo sequenceItemTypeInfo = cco.Cache.GetItemTypeFromCache(CriteriaType.ByName, "Sequence");
            IInnovatorDataSet ds = DB.GetItemInfoFromDatabase(connection, cco.ErrorLookup,
                sequenceItemTypeInfo,
                new string[] { "id", "name", "keyed_name" },
                new ItemCriteria(cco.ErrorLookup, "id", new string[] { id }));
            return new SequenceInfo(ds);
        }

        public string[] GetGuidsItemDependsOn()
        {
            string[] ids = new string[1];
            ids[0] = this._id;
            return ids;
        }
    }
}

namespace Aras.Server.Core.MetaDataInfo
{
	/// <summary>
	/// One server event attached to an item, read from a single row.
	/// </summary>
	[Serializable()]
	class ServerEventInfo
	{
	    private readonly string _serverEvent;
	    private readonly ServerEventVersion _serverEventVersion;
	    private readonly string _id;
	    private readonly string _sourceId;
	    private readonly string _relatedId;
	    private readonly bool _isRequired;


        /// <summary>
        /// Unlike RelationshipTypeInfo, missing string columns default to null here. event_version
        /// is read without a default.
        /// </summary>
        internal ServerEventInfo(IInnovatorDataSet rs)
        {
            _id = Convert.ToString(rs["id", null]);
            _isRequired = Convert.ToBoolean(rs["is_required", false]);
            _relatedId = Convert.ToString(rs["related_id", null]);
            _serverEvent = Convert.ToString(rs["server_event", null]);
            _sourceId = Convert.ToString(rs["source_id", null]);
            var s = Convert.ToString(rs["event_version"]);
            // The comparison is ordinal and case-sensitive: only "version_1" and "version_2" are
            // accepted, and any other text, including an empty one, throws NotSupportedException
            // carrying that text.
            if (string.Equals("version_1", s, StringComparison.Ordinal))
            {
                _serverEventVersion = ServerEventVersion.Version1;
            } else if ( string.Equals("version_2", s, StringComparison.Ordinal))
                _serverEventVersion = ServerEventVersion.Version2;
            else
            {
                throw new NotSupportedException(s);
            }
        }

		internal string ServerEventName
		{
			get
			{
				return this._serverEvent;
			}
		}

		internal string SourceId
		{
			get
			{
				return this._sourceId;
			}
		}

		internal string RelatedId
		{
			get
			{
				return this._relatedId;
			}
		}

		internal string Id
		{
			get
			{
				return this._id;
			}
		}

		internal bool IsRequired
		{
			get
			{
				return this._isRequired;
			}
		}

	    internal ServerEventVersion ServerEventVersion
	    {
	        get
	        {
	            return _serverEventVersion;
	        }
	    }

		/// <summary>
		/// Writes only four attributes: is_required and the event version are left out, and the
		/// three id attributes carry a leading underscore.
		/// </summary>
		internal XmlElement ToXml(XmlDocument doc)
		{
			XmlElement elem = doc.CreateElement("Item");
			elem.SetAttribute("server_event", this._serverEvent);
			elem.SetAttribute("_id", this._id);
			elem.SetAttribute("_related_id", this._relatedId);
			elem.SetAttribute("_source_id", this._sourceId);
			return elem;
		}
	}

	/// <summary>
	/// Ordered server events for one source item.
	/// </summary>
	[Serializable()]
	class ServerEventsList : Aras.IOME.ICacheable
	{
	    [NonSerialized()]
		internal static string EventListFromCacheId = "E6437CC44F5D4AD7AA4158DF262E86DF";
        private readonly ServerEventInfo[] _list;

		/// <summary>
		/// Allocates length + 1 slots; Create passes RowsNumber - 1, so the array ends up with
		/// exactly one slot per row.
		/// </summary>
		private ServerEventsList(int length)
		{
			this._list = new ServerEventInfo[length + 1];
		}

		private ServerEventsList()
		{
			this._list = new ServerEventInfo[0];
		}

		internal ServerEventInfo this[int index]
		{
			get
			{
				return this._list[index];
			}
		}

		internal int Count
		{
			get
			{
				return this._list.Length;
			}
		}

		/// <summary>
		/// An empty id returns an empty list without touching the database. Otherwise the events of
		/// that item are loaded in SORT_ORDER.
		/// </summary>
		internal static ServerEventsList Create(IInnovatorDatabase connection, String id)
		{
		    if (string.IsNullOrEmpty(id))
		    {
                return new ServerEventsList();
		    }
            const string defaultEventVersionParamName = "@default_event_version";
            string eventVersion;
            // When the server_event table has no IS_REQUIRED column, a constant 0 and the bound
            // "version_1" are selected in its place, so every row still passes the version check
            // in ServerEventInfo.
            if (!connection.TableColumnExists("server_event", "IS_REQUIRED"))
            {
                eventVersion = @"0 as 'IS_REQUIRED', " + defaultEventVersionParamName + @" as 'EVENT_VERSION'";
            }
            else
            {
                eventVersion = "IS_REQUIRED, EVENT_VERSION";
            }
            string sql =
                " SELECT ID, SOURCE_ID, RELATED_ID, SERVER_EVENT, " + eventVersion +
                " FROM " +
                connection.GetTableName("SERVER_EVENT") + " WHERE SOURCE_ID = @id " +
                " ORDER BY SORT_ORDER ";
            InnovatorDBCommandParameterCollection pars = new InnovatorDBCommandParameterCollection();
            pars.Add("@id", InnovatorDataType.item_, id);
		    pars.Add(defaultEventVersionParamName, InnovatorDataType.string_, "version_1");
		    IInnovatorDataSet rs = connection.ExecuteSelectCommand(sql, pars);
            // With no rows an empty list is returned instead of calling the sized constructor.
            if (rs.RowsNumber == 0)
            {
                return new ServerEventsList();
            }
            // Example: 3 rows lead to ServerEventsList(2), an array of length 3, which the loop
            // fills from indexes 0 to 2.
            ServerEventsList list = new ServerEventsList(rs.RowsNumber - 1);

            for (int i = 0; i <= rs.RowsNumber - 1; i++)
            {
                list._list[i] = new ServerEventInfo(rs);
                rs.MoveNext();
            }
            return list;
        }

        internal ArrayList ToArrayList()
        {
            ArrayList alist = new ArrayList(this._list.Length);
            XmlDocument dom = XML.CreateNewXMLDocument();
            for (int i = 0; i <= this._list.Length - 1; i++)
            {
                alist.Add(this._list[i].ToXml(dom));
            }
            return alist;
        }

        /// <summary>
        /// Three ids per event in the order Id, RelatedId, SourceId, with no de-duplication.
        /// </summary>
        public string[] GetGuidsItemDependsOn()
        {
            List<string> ids = new List<string>(3*this._list.Length);
            ServerEventInfo sePr = null;
            for (int seIndex = 0; seIndex <= this._list.Length - 1; seIndex++)
            {
                sePr = this._list[seIndex];
                ids.Add(sePr.Id);
                ids.Add(sePr.RelatedId);
                ids.Add(sePr.SourceId);
            }
            return ids.ToArray();
        }
	}
}
namespace Aras.Server.Core
{
    /// <summary>
    /// Enabled handlers for one system event type, kept in SORT_ORDER.
    /// </summary>
    [Serializable()]
    class SystemEventHandlersList : Aras.IOME.ICacheable
    {
        private readonly SystemEventHandlerInfo[] _list;

        /// <summary>
        /// Adds one to count, mirroring ServerEventsList; passing -1 yields an empty array.
        /// </summary>
        private SystemEventHandlersList(int count)
        {
            this._list = new SystemEventHandlerInfo[count + 1];
        }

        internal SystemEventHandlerInfo this[int index]
        {
            get
            {
                return this._list[index];
            }
        }

        internal int Count
        {
            get
            {
                return this._list.Length;
            }
        }
        
        /// <summary>
        /// Joins SystemEvent to SystemEventHandler. The enabled filter sits in the join condition
        /// and the event-type filter in WHERE, so only enabled handlers of the requested event come
        /// back.
        /// </summary>
        internal static SystemEventHandlersList Create(string systemEvent, InnovatorDatabase connection)
        {
            string sql =
"SELECT sysevh.ID, \r\n       sysevh.source_id, \r\n       sysevh.related_id\r\nFROM   "
+ connection.GetTableName("SystemEvent") + " sysev \r\n       INNER JOIN "
+ connection.GetTableName("SystemEventHandler") + " sysevh \r\n         "
+ "ON sysevh.SOURCE_ID = sysev.ID \r\n            AND sysevh.IS_ENABLED = @enabled \r\nWHERE  sysev.EVENT_TYPE = @event_type \r\nORDER  BY sysevh.SORT_ORDER ";
            InnovatorDBCommandParameterCollection pars = new InnovatorDBCommandParameterCollection();
            pars.Add("@event_type", InnovatorDataType.list_, systemEvent);
            pars.Add("@enabled", InnovatorDataType.boolean_, "1");
            IInnovatorDataSet rs = connection.ExecuteSelectCommand(sql, pars);
            // Eof right after the query means no rows; -1 becomes an array of length 0, so Count
            // is 0.
            if (rs.Eof)
            {
                return new SystemEventHandlersList(-1);
            }
            // RowsNumber - 1 plus the constructor's + 1 gives one slot per row.
            SystemEventHandlersList list = new SystemEventHandlersList(rs.RowsNumber - 1);
            for (int i = 0; i <= rs.RowsNumber - 1; i++)
            {
                list._list[i] = new SystemEventHandlerInfo(Convert.ToString(rs["id"]), Convert.ToString(rs["source_id"]), Convert.ToString(rs["related_id"]));
                rs.MoveNext();
            }
            return list;
        }

        /// <summary>
        /// Three ids per handler in the order Id, RelatedId, SourceId.
        /// </summary>
        public string[] GetGuidsItemDependsOn()
        {
            List<string> ids = new List<string>(3*this._list.Length);
            SystemEventHandlerInfo seHandlerInfo = null;
            for (int indexSeHandler = 0; indexSeHandler <= this._list.Length - 1; indexSeHandler++)
            {
                seHandlerInfo = this._list[indexSeHandler];
                ids.Add(seHandlerInfo.Id);
                ids.Add(seHandlerInfo.RelatedId);
                ids.Add(seHandlerInfo.SourceId);
            }
            return ids.ToArray();
        }

        /// <summary>
        /// Plain holder of one handler row's three ids.
        /// </summary>
        [Serializable()]
        internal class SystemEventHandlerInfo 
        {
            private readonly string _id;
            private readonly string _sourceId;
            private readonly string _relatedId;

            internal SystemEventHandlerInfo(string id, string sourceId, string relatedId)
            {
                this._id = id;
                this._sourceId = sourceId;
                this._relatedId = relatedId;
            }

            internal string Id
            {
                get
                {
                    return this._id;
                }
            }
            
            internal string SourceId
            {
                get
                {
                    return this._sourceId;
                }
            }


            internal string RelatedId
            {
                get
                {
                    return this._relatedId;
                }
            }
        }
    }
}
namespace Aras.Server.Core
{
    /// <summary>
    /// Item property whose permission clause is fixed instead of computed.
    /// </summary>
    [Serializable()]
    class ConfigIdSystemPropertyInfo:ItemPropertyInfo
    {
        internal ConfigIdSystemPropertyInfo(IInnovatorDataSet rs):base(rs)
        {
        }

        /// <summary>
        /// Ignores every argument and returns the same constant string, doing no query or cache
        /// lookup.
        /// </summary>
        internal override string GetDiscoverPermissionsSqlClause(ICache cache, IInnovatorDatabase innovatorDatabase, QueryDataInfo queryDataInfo, string dataSourceTableAlias)
      {
            return "9";
        }
    }
}
