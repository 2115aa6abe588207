/*
 * Describes one property of an item type and turns it into SQL and AML. Create picks a subclass by
 * the data type of a PROPERTY row selected with SqlToGetFromDb. A second constructor derives the
 * column of one language of an ml_string property, and a third lays an update request's Property
 * item over a stored property. Query methods add the column to a select list and turn AML criteria
 * into WHERE fragments with bound parameters. Result methods read the column back from a record
 * set, under the same alias, into an AML element or an ItemObject property. Fields are private
 * with getters only, and are set only while constructing.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Xml;
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Generic;
using Aras.Server.Core.ObjectModel.InnovatorTypes;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    /// <summary>
    /// One Property of an item type, read from the PROPERTY table: how its column is selected,
    /// filtered and written to AML. The subclasses change this per data type; this class serves
    /// the plain string-like types and the per-language translations of ml_string properties.
    /// </summary>
    [Serializable]
    internal class PropertyInfo
    {
        /// <summary>
        /// Seven names matched exactly and case-sensitively by IsPropertyNotUpdatable, so "ID" or
        /// "Config_Id" do not match.
        /// </summary>
        private static readonly string[] NotUpdatableProperties =
            { "id", "config_id", "created_by_id", "created_on", "generation", "is_current", "relationship_id" };

        private string _id;
        private string _name;
        private string _label;
        private InnovatorDataType _dataType;
        private string _dataSource;
        private string _sourceId;
        private string _foreignProperty;
        private string _defaultValue;
        private int? _storedLength;
        private string _prec;
        private int? _scale;
        private string _pattern;
        private long? _sortOrder;
        private string _orderBy;
        private int? _keyedNameOrder;
        private string _classPath;
        private bool _isRequired;
        private bool _isIndexed;
        private bool _isKeyed;
        private bool _isHidden2;
        private bool _trackHistory;
        /// <summary>
        /// Set from item_behavior when a row is read, and otherwise only copied; the update
        /// constructor does not change it.
        /// </summary>
        private bool _doFloatToTheLatestVersion;
        /// <summary>
        /// The path GetValue, XmlElement and GetPropertyStringForError use to find the property in
        /// an AML item. It equals the name, except for a translation, which takes the i18n path of
        /// its TranslationInfo.
        /// </summary>
        private string _xpath;
        /// <summary>
        /// When true, _name is the language column, _mlPropName the ml_string property it belongs
        /// to, and _langCode the value written to xml:lang.
        /// </summary>
        private bool _isTranslation;
        private string _mlPropName;
        private string _langId;
        private string _langCode;
        private string _permissionId;
        private string _createdById;
        private string _currentState;
        private string _managedById;
        private string _teamId;
        private string _ownedById;
        private string _relatedId;
        private string _modifiedById;
        private string _configId;
        private string _lockedById;

        #region Constructors

        /// <summary>
        /// Reads the current row of a record set built with SqlToGetFromDb.
        /// </summary>
        internal PropertyInfo(IInnovatorDataSet rs)
        {
            _id = Conversions.ToString(rs["id"]);
            _name = Conversions.ToString(rs["name"]);
            _label = Conversions.ToString(rs["label", null]);
            _dataType = DataTypesConverter.StringToInnDataTypes(Conversions.ToString(rs["data_type", null]));
            _dataSource = Conversions.ToString(rs["data_source", null]);
            _sourceId = Conversions.ToString(rs["source_id", null]);
            _foreignProperty = Conversions.ToString(rs["foreign_property", null]);
            _defaultValue = Conversions.ToString(rs["default_value", null]);
            _storedLength = ToNullableInt(rs["stored_length", null]);
            _prec = Conversions.ToString(rs["prec", null]);
            _scale = ToNullableInt(rs["scale", null]);
            _pattern = Conversions.ToString(rs["pattern", null]);
            object sortOrder = rs["sort_order", null];
            // The sort order is converted only when the column gave a value, so a missing sort
            // order stays null instead of becoming 0.
            _sortOrder = sortOrder == null ? (long?)null : Conversions.ToLong(sortOrder);
            _orderBy = Conversions.ToString(rs["order_by", null]);
            _keyedNameOrder = ToNullableInt(rs["keyed_name_order", null]);
            _classPath = Conversions.ToString(rs["class_path", null]);
            _isRequired = ToBool(rs["is_required", null]);
            _isIndexed = ToBool(rs["is_indexed", null]);
            _isKeyed = ToBool(rs["is_keyed", null]);
            _isHidden2 = ToBool(rs["is_hidden2", null]);
            _trackHistory = ToBool(rs["track_history", null]);
            string itemBehavior = Conversions.ToString(rs["item_behavior", null]);
            // Both comparisons are ordinal, so "Float" or "HARD_FLOAT" leave the flag false; any
            // other behavior, or none, is false too.
            _doFloatToTheLatestVersion = string.Equals(itemBehavior, "float", StringComparison.Ordinal)
                || string.Equals(itemBehavior, "hard_float", StringComparison.Ordinal);
            _permissionId = Conversions.ToString(rs["permission_id", null]);
            _createdById = Conversions.ToString(rs["created_by_id", null]);
            _currentState = Conversions.ToString(rs["current_state", null]);
            _managedById = Conversions.ToString(rs["managed_by_id", null]);
            _teamId = Conversions.ToString(rs["team_id", null]);
            _ownedById = Conversions.ToString(rs["owned_by_id", null]);
            _relatedId = Conversions.ToString(rs["related_id", null]);
            _modifiedById = Conversions.ToString(rs["modified_by_id", null]);
            _configId = Conversions.ToString(rs["config_id", null]);
            _lockedById = Conversions.ToString(rs["locked_by_id", null]);
            // A property read from the table is found in AML under its own name; only the
            // translation constructor sets another path.
            _xpath = _name;
        }

        /// <summary>
        /// The column of one language of an ml_string property: a string property named after the
        /// language column, matched in AML by its i18n element.
        /// </summary>
        internal PropertyInfo(PropertyTranslationsList.TranslationInfo translation, PropertyInfo multilingualProperty)
        {
            // Starts from every field of the ml_string property, such as its label, requiredness
            // and ownership ids, and then replaces the fields that differ per language.
            CopyFrom(multilingualProperty);
            _name = translation.Name;
            _xpath = translation.Xpath;
            _dataType = translation.Data_type;
            _isTranslation = translation.Is_translation;
            _mlPropName = translation.Ml_prop_name;
            _sourceId = translation.Source_id;
            _langId = translation.Lang_id;
            _langCode = translation.Lang_code;
            _defaultValue = translation.Default_value;
            // The language column does not count as a key, an index or a keyed-name part, even
            // when the ml_string property does.
            _isKeyed = false;
            _isIndexed = false;
            _keyedNameOrder = null;
        }

        /// <summary>
        /// The property as a Property item of an update request would make it: each field the
        /// request holds replaces the one of the stored property.
        /// </summary>
        internal PropertyInfo(XmlElement item, ICache cache, XML xml, PropertyInfo storedProperty)
        {
            // Fields the request can change are overwritten below. Others, such as sort_order,
            // track_history, item_behavior and the ownership ids, keep the stored values.
            CopyFrom(storedProperty);
            _name = GetRequestValue(item, xml, "name", _name);
            // The path follows the name, so a renamed property is then looked up in AML under its
            // new name.
            _xpath = _name;
            _label = GetRequestValue(item, xml, "label", _label);
            // The data type changes only when the request sends it; DataTypesConverter maps the
            // text the same way the row constructor does.
            if (XML.ItemPropertyExists(item, "data_type"))
            {
                _dataType = DataTypesConverter.StringToInnDataTypes(xml.GetItemProperty(item, "data_type"));
            }
            if (XML.ItemPropertyExists(item, "data_source"))
            {
                // With is_null="1" the data source is cleared. Otherwise GetRelId gives the id of
                // the referenced item, not the element's text.
                _dataSource = XML.IsItemPropertyNullInternal(item, "data_source") ? null : xml.GetRelId(item, "data_source");
            }
            _foreignProperty = GetRequestValue(item, xml, "foreign_property", _foreignProperty);
            _defaultValue = GetRequestValue(item, xml, "default_value", _defaultValue);
            // Integers travel through invariant text so GetRequestValue can fall back to the
            // stored value. Stored 32 gives "32" and back 32. Stored null gives "", and
            // ToNullableInt turns "" back into null.
            _storedLength = ToNullableInt(GetRequestValue(item, xml, "stored_length", Convert.ToString(_storedLength, CultureInfo.InvariantCulture)));
            _prec = GetRequestValue(item, xml, "prec", _prec);
            _scale = ToNullableInt(GetRequestValue(item, xml, "scale", Convert.ToString(_scale, CultureInfo.InvariantCulture)));
            _pattern = GetRequestValue(item, xml, "pattern", _pattern);
            _orderBy = GetRequestValue(item, xml, "order_by", _orderBy);
            _keyedNameOrder = ToNullableInt(GetRequestValue(item, xml, "keyed_name_order", Convert.ToString(_keyedNameOrder, CultureInfo.InvariantCulture)));
            _classPath = GetRequestValue(item, xml, "class_path", _classPath);
            // Booleans travel as "1" or "0". A request value other than "1", such as "true", makes
            // the flag false.
            _isRequired = ToBool(GetRequestValue(item, xml, "is_required", _isRequired ? "1" : "0"));
            _isIndexed = ToBool(GetRequestValue(item, xml, "is_indexed", _isIndexed ? "1" : "0"));
            _isKeyed = ToBool(GetRequestValue(item, xml, "is_keyed", _isKeyed ? "1" : "0"));
        }

        /// <summary>
        /// Copies every field one by one; the row constructor reads the same fields, and ToXml
        /// writes some of them.
        /// </summary>
        private void CopyFrom(PropertyInfo source)
        {
            _id = source._id;
            _name = source._name;
            _label = source._label;
            _dataType = source._dataType;
            _dataSource = source._dataSource;
            _sourceId = source._sourceId;
            _foreignProperty = source._foreignProperty;
            _defaultValue = source._defaultValue;
            _storedLength = source._storedLength;
            _prec = source._prec;
            _scale = source._scale;
            _pattern = source._pattern;
            _sortOrder = source._sortOrder;
            _orderBy = source._orderBy;
            _keyedNameOrder = source._keyedNameOrder;
            _classPath = source._classPath;
            _isRequired = source._isRequired;
            _isIndexed = source._isIndexed;
            _isKeyed = source._isKeyed;
            _isHidden2 = source._isHidden2;
            _trackHistory = source._trackHistory;
            _doFloatToTheLatestVersion = source._doFloatToTheLatestVersion;
            _xpath = source._xpath;
            _isTranslation = source._isTranslation;
            _mlPropName = source._mlPropName;
            _langId = source._langId;
            _langCode = source._langCode;
            _permissionId = source._permissionId;
            _createdById = source._createdById;
            _currentState = source._currentState;
            _managedById = source._managedById;
            _teamId = source._teamId;
            _ownedById = source._ownedById;
            _relatedId = source._relatedId;
            _modifiedById = source._modifiedById;
            _configId = source._configId;
            _lockedById = source._lockedById;
        }

        /// <summary>
        /// The request's value of the field, or current when the request leaves it out; a field
        /// sent with is_null="1" gives null.
        /// </summary>
        private static string GetRequestValue(XmlElement item, XML xml, string field, string current)
        {
            // No element for the field at all: the request does not touch it.
            if (!XML.ItemPropertyExists(item, field))
            {
                return current;
            }
            // Checked before reading the text, so an is_null element gives null even if it has
            // text.
            if (XML.IsItemPropertyNullInternal(item, field))
            {
                return null;
            }
            return xml.GetItemProperty(item, field);
        }

        /// <summary>
        /// Null or empty text gives null. Other text is converted by Conversions.ToInteger, e.g.
        /// "128" gives 128.
        /// </summary>
        private static int? ToNullableInt(object value)
        {
            string text = Conversions.ToString(value);
            if (string.IsNullOrEmpty(text))
            {
                return null;
            }
            // Reached only for text with at least one character.
            return Conversions.ToInteger(text);
        }

        /// <summary>
        /// Only the exact text "1" is true; null, "", "0", "true" and " 1" are all false.
        /// </summary>
        private static bool ToBool(object value)
        {
            return string.Equals(Conversions.ToString(value), "1", StringComparison.Ordinal);
        }

        #endregion

        #region Factory

        /// <summary>
        /// The select of PROPERTY rows for the constructor, with the label in the session's
        /// language (the default language's label when that one is empty).
        /// </summary>
        internal static string SqlToGetFromDb(IInnovatorDatabase connection, string whereClause)
        {
            // Columns are named as the row constructor reads them. The label is {0}({1}, {2}): the
            // sqlNull function of the connection applied to the session-language column and then
            // the default-language column. whereClause goes into the text as given; its values are
            // bound by the caller, as Create does with @id.
            return string.Format(CultureInfo.InvariantCulture, @"SELECT id, name, {0}({1}, {2}) label, data_type, data_source, source_id, 
       foreign_property, default_value, stored_length, prec, scale, pattern, sort_order, order_by, 
       keyed_name_order, class_path, is_required, is_indexed, is_keyed, is_hidden2, track_history, 
       item_behavior, permission_id, created_by_id, current_state, managed_by_id, team_id, owned_by_id, 
       related_id, modified_by_id, config_id, locked_by_id 
FROM   {3} 
WHERE  {4}",
                connection.sqlNull(), I18NHelper.GetRealColumnNm("label"), I18NHelper.GetDefaultColumnNm("label"),
                connection.GetTableName("PROPERTY"), whereClause);
        }

        /// <summary>
        /// Makes the class that handles the row's data type.
        /// </summary>
        internal static PropertyInfo Create(IInnovatorDataSet rs)
        {
            // Reads the same data_type column as the constructor, so the subclass chosen and the
            // type it stores agree.
            switch (DataTypesConverter.StringToInnDataTypes(Conversions.ToString(rs["data_type", null])))
            {
                case InnovatorDataType.ml_string_:
                    return new MultiLingualStringPropertyInfo(rs);
                case InnovatorDataType.date_:
                    return new DatePropertyInfo(rs);
                case InnovatorDataType.formatted_text_:
                    return new FormattedTextPropertyInfo(rs);
                case InnovatorDataType.item_:
                    // Item properties are built by ItemPropertyInfo itself, which decides from the
                    // row rather than from the type alone.
                    return ItemPropertyInfo.CreateDependentOnName(rs);
                // string and text share one class.
                case InnovatorDataType.string_:
                case InnovatorDataType.text_:
                    return new TextPropertyInfo(rs);
                case InnovatorDataType.integer_:
                    return new IntegerPropertyInfo(rs);
                case InnovatorDataType.float_:
                    return new FloatPropertyInfo(rs);
                case InnovatorDataType.decimal_:
                    return new DecimalPropertyInfo(rs);
                case InnovatorDataType.boolean_:
                    return new BooleanPropertyInfo(rs);
                case InnovatorDataType.federated_:
                    return new FederatedPropertyInfo(rs);
                case InnovatorDataType.foreign_:
                    return new ForeignPropertyInfo(rs);
                case InnovatorDataType.mv_list_:
                    return new MultiValueListPropertyInfo(rs);
                case InnovatorDataType.md5_:
                    return new Md5PropertyInfo(rs);
                // Types not listed here, e.g. list_, color_, sequence_ or filter_list_, use this
                // class unchanged.
                default:
                    return new PropertyInfo(rs);
            }
        }

        /// <summary>
        /// Reads the property of that id from the database, bypassing the cache.
        /// </summary>
        internal static PropertyInfo Create(IInnovatorDatabase connection, string id)
        {
            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, id);
            // The id is bound as an item_ parameter, and the select text holds only the @id
            // placeholder.
            IInnovatorDataSet rs = connection.ExecuteSelectCommand(SqlToGetFromDb(connection, "id = @id"), parameters);
            // An id with no row throws instead of returning null; when several rows match, only
            // the current (first) one is read.
            if (rs.Eof)
            {
                throw new ArgumentException("No property found with id=" + id);
            }
            return Create(rs);
        }

        /// <summary>
        /// Properties the server alone sets: an update request cannot change them.
        /// </summary>
        internal static bool IsPropertyNotUpdatable(string propertyName)
        {
            // Array.IndexOf uses default string equality, so the match is exact and
            // case-sensitive; a null name matches nothing and gives false.
            return Array.IndexOf(NotUpdatableProperties, propertyName) >= 0;
        }

        #endregion

        #region Properties

        internal string Id { get { return _id; } }
        internal string Name { get { return _name; } }
        internal string Label { get { return _label; } }
        internal InnovatorDataType Data_type { get { return _dataType; } }
        internal string Data_source { get { return _dataSource; } }
        internal string Source_id { get { return _sourceId; } }
        internal string Foreign_property { get { return _foreignProperty; } }
        internal string Default_value { get { return _defaultValue; } }
        internal int? Stored_length { get { return _storedLength; } }
        internal string Prec { get { return _prec; } }
        internal int? Scale { get { return _scale; } }
        internal string Pattern { get { return _pattern; } }
        internal long? Sort_order { get { return _sortOrder; } }
        internal string OrderBy { get { return _orderBy; } }
        internal int? Keyed_name_order { get { return _keyedNameOrder; } }
        internal string Class_path { get { return _classPath; } }
        internal bool Is_required { get { return _isRequired; } }
        internal bool Is_indexed { get { return _isIndexed; } }
        internal bool Is_keyed { get { return _isKeyed; } }
        internal bool Is_hidden2 { get { return _isHidden2; } }
        internal bool TrackHistory { get { return _trackHistory; } }

        /// <summary>
        /// True for an item property whose behavior is float or hard_float: it follows the newest
        /// generation of the item it points to.
        /// </summary>
        internal bool DoFloatToTheLatestVersion { get { return _doFloatToTheLatestVersion; } }

        /// <summary>
        /// Where the property's element is in an AML item.
        /// </summary>
        internal string Xpath { get { return _xpath; } }

        internal bool Is_translation { get { return _isTranslation; } }
        internal string Ml_prop_name { get { return _mlPropName; } }
        internal string Lang_id { get { return _langId; } }
        internal string Lang_code { get { return _langCode; } }

        /// <summary>
        /// A null name is tested as the empty string, so the regex never receives null.
        /// </summary>
        internal bool Is_System { get { return Constants.SystemProperties.IsMatch(_name ?? string.Empty); } }
        internal bool Not_Updatable { get { return IsPropertyNotUpdatable(_name); } }

        internal string Permission_id { get { return _permissionId; } }
        internal string Created_by_id { get { return _createdById; } }
        internal string Current_state { get { return _currentState; } }
        internal string Managed_by_id { get { return _managedById; } }
        internal string Team_id { get { return _teamId; } }
        internal string Owned_by_id { get { return _ownedById; } }
        internal string Related_id { get { return _relatedId; } }
        internal string Modified_by_id { get { return _modifiedById; } }
        internal string Config_id { get { return _configId; } }
        internal string Locked_by_id { get { return _lockedById; } }

        #endregion

        #region Helpers

        internal string GetLabel()
        {
            // Both null and "" labels fall back to the name, e.g. no label on part_number gives
            // "part_number".
            return string.IsNullOrEmpty(_label) ? _name : _label;
        }

        /// <summary>
        /// The result column that holds the property when it is selected under columnName.
        /// </summary>
        internal string GetColumnAlias(string columnName)
        {
            // Every select and read in this class goes through here, so the alias used in
            // PopulateQueryDataInfo is the one GetValueFromRecordSet and PropertyValueToItemObject
            // look up.
            return columnName;
        }

        internal string GetUniqueParamName(IInnovatorDatabase innovatorDatabase, string tableName, InnovatorDBCommandParameterCollection dbCmdParams)
        {
            // The property name is the base of the parameter name; the database call gets
            // dbCmdParams as it stands.
            return innovatorDatabase.GetUniqueParameterName(tableName, _name, dbCmdParams);
        }

        /// <summary>
        /// The item property (on this item type) whose item a foreign property reads.
        /// </summary>
        internal PropertyInfo GetDataSourceProperty(ICache cache)
        {
            // Looks up the cache with this property's source_id and data_source.
            return cache.GetPropertyInfoByIdFromCache(_sourceId, _dataSource);
        }

        /// <summary>
        /// The property's value in an AML item: the id of a nested item, else the element text;
        /// null when the item lacks the property.
        /// </summary>
        internal string GetValue(XmlElement item)
        {
            // For a translation _xpath is its i18n path, so the value read is that language's
            // text.
            XmlNode node = item.SelectSingleNode(_xpath);
            if (node == null)
            {
                return null;
            }
            // A property holding a nested Item gives the id attribute, or "" if the Item has no
            // id; the nested text is not read.
            var nestedItem = node.SelectSingleNode("Item") as XmlElement;
            return nestedItem != null ? nestedItem.GetAttribute("id") : node.InnerText;
        }

        /// <summary>
        /// Sets the property of the AML item to null (is_null="1").
        /// </summary>
        internal void SetNullValue(XmlElement item)
        {
            // Adds the element when missing, so afterwards the item always carries the property.
            XmlElement element = XmlElement(item, true);
            if (element != null)
            {
                // Text is cleared first so the element never holds a value together with
                // is_null="1".
                element.InnerText = string.Empty;
                element.SetAttribute("is_null", "1");
            }
        }

        /// <summary>
        /// Only properties outside the system ones may have their column changed.
        /// </summary>
        internal bool CanBeCustomizedSuchWay(PropertyInfo newProperty)
        {
            // In this class newProperty does not affect the answer; only the current name is
            // tested against the system-property pattern.
            return !Is_System;
        }

        internal XmlElement ToXml(XmlDocument dom)
        {
            XmlElement itemNd = dom.CreateElement("Item");
            itemNd.SetAttribute("type", "Property");
            // The id attribute is always set; the fields below appear only when they have text.
            itemNd.SetAttribute("id", _id);
            AppendField(itemNd, "name", _name);
            AppendField(itemNd, "label", _label);
            AppendField(itemNd, "data_type", DataTypesConverter.InnDataTypesToString(_dataType));
            AppendField(itemNd, "data_source", _dataSource);
            AppendField(itemNd, "source_id", _sourceId);
            AppendField(itemNd, "foreign_property", _foreignProperty);
            AppendField(itemNd, "default_value", _defaultValue);
            AppendField(itemNd, "stored_length", Convert.ToString(_storedLength, CultureInfo.InvariantCulture));
            AppendField(itemNd, "prec", _prec);
            AppendField(itemNd, "scale", Convert.ToString(_scale, CultureInfo.InvariantCulture));
            AppendField(itemNd, "pattern", _pattern);
            AppendField(itemNd, "sort_order", Convert.ToString(_sortOrder, CultureInfo.InvariantCulture));
            AppendField(itemNd, "order_by", _orderBy);
            AppendField(itemNd, "keyed_name_order", Convert.ToString(_keyedNameOrder, CultureInfo.InvariantCulture));
            AppendField(itemNd, "class_path", _classPath);
            // Flags become "1" or "0", both non-empty, so these four elements are always written.
            AppendField(itemNd, "is_required", _isRequired ? "1" : "0");
            AppendField(itemNd, "is_indexed", _isIndexed ? "1" : "0");
            AppendField(itemNd, "is_keyed", _isKeyed ? "1" : "0");
            AppendField(itemNd, "is_hidden2", _isHidden2 ? "1" : "0");
            return itemNd;
        }

        /// <summary>
        /// Null and "" are both left out, so a stored_length of null (given as "") adds no element.
        /// </summary>
        private static void AppendField(XmlElement itemNd, string name, string value)
        {
            if (!string.IsNullOrEmpty(value))
            {
                XML.AppendNewNode(itemNd, name).InnerText = value;
            }
        }

        #endregion

        #region Query

        /// <summary>
        /// Whether the property is a column of the item type's own table.
        /// </summary>
        internal virtual bool CanBeSelectedFromDatabase()
        {
            // Subclasses return false for properties not read from the item type's own table;
            // callers can then skip adding them to the select.
            return true;
        }

        protected internal virtual void PopulateQueryDataInfo(string tableName, QueryDataInfo queryDataInfo, ICache cache, IDatabase db, IErrorLookup errorLookup)
        {
            // With no alias given, the column is selected under the property's own name.
            PopulateQueryDataInfo(tableName, _name, queryDataInfo, cache, db, errorLookup);
        }

        /// <summary>
        /// Adds the property's column to the select list under columnAlias.
        /// </summary>
        protected internal virtual void PopulateQueryDataInfo(string tableName, string columnAlias, QueryDataInfo queryDataInfo, ICache cache, IDatabase db, IErrorLookup errorLookup)
        {
            // E.g. table t and property name give "t.name AS name"; the alias passes through
            // GetColumnAlias like every read of it.
            queryDataInfo.SelectList.Add(tableName + "." + _name + " AS " + GetColumnAlias(columnAlias));
        }

        /// <summary>
        /// The column expression a criterion compares.
        /// </summary>
        protected virtual string GetPropertyName(IInnovatorDatabase innovatorDatabase, string tableName, string condition, string languageCode)
        {
            // For a translation, _name is the language column, so criteria compare that language's
            // text.
            return tableName + "." + _name;
        }

        /// <summary>
        /// The SQL operator of an AML condition.
        /// </summary>
        protected virtual string GetSignByCondition(string condition)
        {
            // Conditions are matched lowercased, so "EQ" and "Like" work; null is tested as "" and
            // throws below.
            switch ((condition ?? string.Empty).ToLowerInvariant())
            {
                case "eq": return "=";
                case "ne": return "!=";
                case "lt": return "<";
                case "le": return "<=";
                case "gt": return ">";
                case "ge": return ">=";
                case "like": return "like";
                case "not like": return "not like";
                case "in": return "in";
                case "not in": return "not in";
                case "between": return "between";
                case "not between": return "not between";
                case "is null": return "is null";
                case "is not null": return "is not null";
                case "is": return "is";
                case "is not": return "is not";
                default:
                    // Any condition outside the sixteen cases, such as "skip", fails here;
                    // ConvertCriteriaToSqlClause handles skip before calling this.
                    throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "Condition '" + condition + "' on " + _name + " is not supported");
            }
        }

        /// <summary>
        /// The value bound for a criterion: a like pattern takes * (and %) as its wildcard, and _
        /// in it matches itself.
        /// </summary>
        protected virtual object GetDbParamValue(IInnovatorDatabase innovatorDatabase, ICache cache, string condition, string value)
        {
            if (string.Equals(condition, "like", StringComparison.Ordinal) || string.Equals(condition, "not like", StringComparison.Ordinal))
            {
                // Backslashes are doubled first so the \ added before _ is the only escape. "A_B*"
                // becomes "A\_B%" and "C:\x*" becomes "C:\\x%"; a % already in the value is kept
                // and works as a wildcard.
                return value.Replace(@"\", @"\\").Replace("*", "%").Replace("_", @"\_");
            }
            return value;
        }

        internal InnovatorDataType GetDbParamType(string condition)
        {
            // A like pattern is text, even on a numeric or date column.
            if (string.Equals(condition, "like", StringComparison.Ordinal) || string.Equals(condition, "not like", StringComparison.Ordinal))
            {
                return InnovatorDataType.string_;
            }
            // These types are bound as themselves; ml_string, text, formatted_text and any other
            // type are bound as string_.
            switch (_dataType)
            {
                case InnovatorDataType.integer_:
                case InnovatorDataType.float_:
                case InnovatorDataType.decimal_:
                case InnovatorDataType.date_:
                case InnovatorDataType.boolean_:
                case InnovatorDataType.item_:
                case InnovatorDataType.md5_:
                case InnovatorDataType.color_:
                case InnovatorDataType.list_:
                case InnovatorDataType.filter_list_:
                case InnovatorDataType.color_list_:
                case InnovatorDataType.sequence_:
                    return _dataType;
                // Includes string_ itself, so the default returns the same type for it.
                default:
                    return InnovatorDataType.string_;
            }
        }

        /// <summary>
        /// Turns an AML criterion on the property into SQL, adding the values it binds to
        /// dbCmdParams. in takes a list of SQL values or a SELECT, between "a and b"; skip gives no
        /// criterion.
        /// </summary>
        protected internal virtual string ConvertCriteriaToSqlClause(ICache cache, IInnovatorDatabase innovatorDatabase, IUtilities utilities, string tableName, string condition, string value, string languageCode, InnovatorDBCommandParameterCollection dbCmdParams)
        {
            // A null condition and a blank one both mean eq; "  Like " becomes "like".
            string cond = (condition ?? "eq").Trim().ToLowerInvariant();
            if (cond.Length == 0)
            {
                cond = "eq";
            }
            // skip adds no parameter and returns "", which callers can drop from the WHERE.
            if (string.Equals(cond, "skip", StringComparison.Ordinal))
            {
                return string.Empty;
            }

            // The column and the sign are worked out before the switch; an unsupported condition
            // therefore throws before any parameter is added.
            string propertyName = GetPropertyName(innovatorDatabase, tableName, cond, languageCode);
            string sign = GetSignByCondition(cond);
            switch (cond)
            {
                case "is null":
                case "is not null":
                    // No value is read or bound, e.g. "t.name is null".
                    return propertyName + " " + sign;
                case "is":
                case "is not":
                    // The value says what the column is compared with; only null is allowed.
                    if (!string.IsNullOrEmpty(value) && !string.Equals(value.Trim(), "null", StringComparison.OrdinalIgnoreCase))
                    {
                        throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "Condition '" + condition + "' on " + _name + " takes only null");
                    }
                    // An empty value or "null" in any case gives e.g. "t.name is not null"; any
                    // other value threw above.
                    return propertyName + " " + sign + " null";
                case "in":
                case "not in":
                    // GetDbParamValue returns the value unchanged here. The list becomes part of
                    // the SQL text as given, and no parameter is added for it.
                    string list = Conversions.ToString(GetDbParamValue(innovatorDatabase, cache, cond, value)).Trim();
                    if (!list.StartsWith("(", StringComparison.Ordinal))
                    {
                        // "'a','b'" becomes "('a','b')". A value already starting with "(", such
                        // as "(SELECT id FROM t2)", is kept as is.
                        list = "(" + list + ")";
                    }
                    return propertyName + " " + sign + " " + list;
                case "between":
                case "not between":
                    // The first bound is matched lazily, so "1 and 5" gives 1 and 5, while "a and
                    // b and c" gives "a" and "b and c". A value without " and " between two parts
                    // throws.
                    Match bounds = Regex.Match(value ?? string.Empty, @"^\s*(.*?)\s+and\s+(.*?)\s*$", RegexOptions.IgnoreCase);
                    if (!bounds.Success)
                    {
                        throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "Value " + value + " for " + _name + " is not of the form 'a and b'");
                    }
                    // Each bound is bound as an eq value, with the column's parameter type and no
                    // like escaping.
                    string fromParam = GetUniqueParamName(innovatorDatabase, tableName, dbCmdParams);
                    dbCmdParams.Add(fromParam, GetDbParamType("eq"), GetDbParamValue(innovatorDatabase, cache, "eq", bounds.Groups[1].Value));
                    // This name is asked for after the first parameter is already in dbCmdParams,
                    // so both calls see the collection as it then stands.
                    string toParam = GetUniqueParamName(innovatorDatabase, tableName, dbCmdParams);
                    dbCmdParams.Add(toParam, GetDbParamType("eq"), GetDbParamValue(innovatorDatabase, cache, "eq", bounds.Groups[2].Value));
                    return propertyName + " " + sign + " " + fromParam + " and " + toParam;
                default:
                    // A sign that is a like (text eq and ne) matches the value as a pattern.
                    bool isLike = sign == "like" || sign == "not like";
                    string valueCondition = isLike ? sign : cond;
                    string paramName = GetUniqueParamName(innovatorDatabase, tableName, dbCmdParams);
                    dbCmdParams.Add(paramName, GetDbParamType(valueCondition), GetDbParamValue(innovatorDatabase, cache, valueCondition, value));
                    // E.g. "t.name like @p ESCAPE '\'", which makes the \_ and \\ that
                    // GetDbParamValue added match a literal _ and \.
                    return propertyName + " " + sign + " " + paramName + (isLike ? @" ESCAPE '\'" : string.Empty);
            }
        }

        /// <summary>
        /// The nested item of an item criterion (&lt;prop&gt;&lt;Item .../&gt;&lt;/prop&gt;), or
        /// null when the criterion is a plain value.
        /// </summary>
        internal virtual XmlElement GetItemCondition(ICache cache, XmlElement item)
        {
            // Only the first Item child counts; text alongside it is ignored.
            return item.SelectSingleNode("Item") as XmlElement;
        }

        /// <summary>
        /// The property whose column holds the value: the property itself, except for foreign
        /// properties.
        /// </summary>
        internal virtual PropertyInfo GetRealPropertyInfo(ICache cache)
        {
            return this;
        }

        /// <summary>
        /// The item type the property's value points to; null for properties of no item type.
        /// </summary>
        internal virtual ItemTypeInfo GetDataSourceItemType(ICache cache)
        {
            return null;
        }

        /// <summary>
        /// 9 (get) unless a subclass selects a permission column for the value.
        /// </summary>
        internal virtual int GetPermissionValue(IInnovatorDataSet rs, string columnAlias)
        {
            // The same number for every row and alias in this class; rs and columnAlias are not
            // read.
            return 9;
        }

        #endregion

        #region Result

        /// <summary>
        /// The value of the column selected under columnAlias, as text; null for NULL.
        /// </summary>
        internal virtual string GetValueFromRecordSet(ICache cache, IInnovatorDataSet rs, string columnAlias)
        {
            object value = rs[GetColumnAlias(columnAlias), null];
            // A non-null value of any column type is made text by Conversions.ToString.
            return value == null ? null : Conversions.ToString(value);
        }

        /// <summary>
        /// The property's element in the AML item parentElement, added when the row has a value
        /// or the select is not empty; null otherwise.
        /// </summary>
        internal virtual XmlElement CreateXmlElement(CallContext cco, IInnovatorDataSet rs, bool selectIsEmpty, XmlElement parentElement, string columnAlias)
        {
            // With an empty select only properties that have a value appear; otherwise the element
            // is added even for NULL, and RowToXmlSetValue marks it is_null.
            if (selectIsEmpty && GetValueFromRecordSet(cco.Cache, rs, columnAlias) == null)
            {
                return null;
            }
            // Reuses an element already in parentElement instead of adding a second one.
            return XmlElement(parentElement, true);
        }

        /// <summary>
        /// Writes the row's value into the property's element, or is_null="1" for NULL.
        /// </summary>
        internal virtual void RowToXmlSetValue(CallContext cco, ItemTypeInfo itemType, XmlElement resultNd, IInnovatorDataSet rs, string columnAlias)
        {
            // Null when CreateXmlElement skipped the property, so nothing is written.
            if (resultNd == null)
            {
                return;
            }
            string value = GetValueFromRecordSet(cco.Cache, rs, columnAlias);
            if (value == null)
            {
                resultNd.InnerText = string.Empty;
                resultNd.SetAttribute("is_null", "1");
            }
            else
            {
                resultNd.InnerText = value;
            }
        }

        internal virtual XmlElement RowToXml(CallContext cco, GetItemProxy.SelectedColumnInfo columnInfo, IInnovatorDataSet rs, XmlElement parentElement, bool selectIsEmpty, bool doExpand, ItemTypeInfo itemType, string columnAlias)
        {
            XmlElement resultNd = CreateXmlElement(cco, rs, selectIsEmpty, parentElement, columnAlias);
            // Must follow CreateXmlElement, which may return null; RowToXmlSetValue then does
            // nothing.
            RowToXmlSetValue(cco, itemType, resultNd, rs, columnAlias);
            return resultNd;
        }

        internal XmlElement XmlElement(XmlElement parentNode, bool doAppendIfNotExists)
        {
            // The short overloads pass the property's own name and false for
            // setDefaultLang4MlStringElements.
            return XmlElement(parentNode, _name, doAppendIfNotExists, false);
        }

        internal XmlElement XmlElement(XmlElement parentNode, bool doAppendIfNotExists, bool setDefaultLang4MlStringElements)
        {
            return XmlElement(parentNode, _name, doAppendIfNotExists, setDefaultLang4MlStringElements);
        }

        internal XmlElement XmlElement(XmlElement parentNode, string name, bool doAppendIfNotExists)
        {
            return XmlElement(parentNode, name, doAppendIfNotExists, false);
        }

        /// <summary>
        /// The element called name in parentNode (for a translation, its i18n element of the
        /// language), added when missing and doAppendIfNotExists is set, else null.
        /// </summary>
        internal virtual XmlElement XmlElement(XmlElement parentNode, string name, bool doAppendIfNotExists, bool setDefaultLang4MlStringElements)
        {
            // A translation asked for by its own column name is found by its i18n path; any other
            // name is looked up as a plain child element.
            bool isOwnTranslation = _isTranslation && string.Equals(name, _name, StringComparison.Ordinal);
            var element = parentNode.SelectSingleNode(isOwnTranslation ? _xpath : name) as XmlElement;
            if (element == null && doAppendIfNotExists)
            {
                if (isOwnTranslation)
                {
                    // The element is named after the ml_string property (e.g. name) in the
                    // I18NHelper namespace, with xml:lang set to the language code (e.g. de).
                    // Several translations can therefore sit side by side under one parent.
                    element = parentNode.OwnerDocument.CreateElement(I18NHelper.NamespacePrefix, _mlPropName, I18NHelper.NamespaceUri);
                    XmlAttribute langAttribute = parentNode.OwnerDocument.CreateAttribute("xml:lang", I18NHelper.XmlNamespaceUri);
                    langAttribute.InnerText = _langCode;
                    element.SetAttributeNode(langAttribute);
                    element = (XmlElement)parentNode.AppendChild(element);
                }
                else
                {
                    // A plain element named after the property or the given name.
                    element = XML.AppendNewNode(parentNode, name);
                }
            }
            return element;
        }

        /// <summary>
        /// The item object property the value goes to: a translation adds its language to the
        /// ml_string property it belongs to.
        /// </summary>
        internal virtual string GetPropertyNameForItemObject()
        {
            // Several translation columns thus map to one ItemObject property, the ml_string one.
            return _isTranslation ? _mlPropName : _name;
        }

        internal virtual IPropertyDefinition GetPropertyDefinition(CallContext cco, DataSetReaderOptions options)
        {
            // A translation's value holds several languages, so its definition is
            // MultilingualString? instead of string.
            if (_isTranslation)
            {
                return new PropertyDefinition<MultilingualString?>(GetPropertyNameForItemObject(), true);
            }
            return new PropertyDefinition<string>(GetPropertyNameForItemObject(), true);
        }

        internal virtual void PropertyValueToItemObject(ItemObject itemObj, CallContext cco, DataSetReaderOptions options, GetItemProxy.SelectedColumnInfo columnInfo, InnovatorDataSet rs, ItemTypeInfo itemType, string prop_name)
        {
            // A translation is read from its own column; the property it fills is the ml_string.
            string column = _isTranslation && string.Equals(prop_name, _mlPropName, StringComparison.Ordinal) ? _name : prop_name;
            // The value is read under the alias of that column; when SelectIsEmpty is set, a NULL
            // adds nothing to the item object.
            object value = rs[GetColumnAlias(column), null];
            if (options.HasFlag(DataSetReaderOptions.SelectIsEmpty) && value == null)
            {
                return;
            }

            IProperty property = itemObj.Property(prop_name);
            if (!_isTranslation)
            {
                property.SetValue(value == null ? null : Conversions.ToString(value));
                return;
            }

            // MultilingualString is a value type (it is used as MultilingualString?), so text is a
            // copy. It starts from the languages already set, or empty when the property is
            // unknown or null.
            MultilingualString text = property.IsUnknown || property.GetValue() == null
                ? default(MultilingualString)
                : (MultilingualString)property.GetValue();
            // Only this language is set. Without the SetValue below, the language would stay in
            // the local copy and be lost.
            text.SetString(_langCode, Conversions.ToString(value));
            property.SetValue(text);
        }

        /// <summary>
        /// How the property is named in an error about its value, e.g. Name 'Part 1'.
        /// </summary>
        internal virtual string GetPropertyStringForError(XmlElement faultDom, IGetItemProxy getItem)
        {
            // The value is read from faultDom at _xpath, so a translation reports its own
            // language's text.
            return GetLabel() + " '" + XML.GetNodeElement(faultDom, _xpath) + "'";
        }

        /// <summary>
        /// Whether the property takes part in a copy of its item; propertyNewValue may be set to
        /// the SQL the copy inserts.
        /// </summary>
        protected internal virtual bool OnCopy(OnPropertyCopyEventData copyEventData, ref string propertyNewValue)
        {
            // Every property takes part in the copy here, and propertyNewValue is left as the
            // caller passed it.
            return true;
        }

        #endregion
    }
}
