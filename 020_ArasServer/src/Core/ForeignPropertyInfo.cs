/*
 * Handles properties whose values live on another item, reached through an item property that
 * serves as the data source. Nearly every operation first calls GetRealPropertyInfo, which follows
 * foreign links until it reaches a property that is not foreign. It then hands reading, XML output
 * and object population to that property, but under this property's Name. For queries,
 * PopulateQueryDataInfo builds a chain of LEFT JOINs through AddJoin, and joins are shared through
 * QueryDataInfo.FkTables. ConvertCriteriaToSqlClause turns criteria into an IN subquery on the
 * foreign table. A static table maps CLR property types back to InnovatorDataType so
 * GetPropertyDefinition can rebuild the real definition as a nullable one.
 */
#region

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.Linq;
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Generic;
using Aras.Server.Core.ObjectModel.InnovatorTypes;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;

#endregion

namespace Aras.Server.Core
{
    [Serializable]
    internal class ForeignPropertyInfo : PropertyInfo
    {
        #region Member Fields

        /// <summary>
        /// Maps CLR property types, both plain and Nullable forms, to their InnovatorDataType. It
        /// is filled once by the static constructor and only read afterwards, by
        /// GetInnovatorDataTypeByPropertyDefinition.
        /// </summary>
        private static Dictionary<Type, InnovatorDataType> _dicTypeToEnum;

        #endregion

        #region Constructors

        internal ForeignPropertyInfo(IInnovatorDataSet rs)
            : base(rs)
        {
        }

        static ForeignPropertyInfo()
        {
            // The runtime runs a static constructor once, before the type is first used, so the
            // table is complete before any lookup.
            Init();
        }

        #endregion

        #region Member Methods

        private static void Init()
        {
            _dicTypeToEnum = new Dictionary<Type, InnovatorDataType>();
            _dicTypeToEnum.Add(typeof(Nullable<bool>), InnovatorDataType.boolean_);
            _dicTypeToEnum.Add(typeof(bool), InnovatorDataType.boolean_);

            _dicTypeToEnum.Add(typeof(Nullable<DateTime>), InnovatorDataType.date_);
            _dicTypeToEnum.Add(typeof(DateTime), InnovatorDataType.date_);

            _dicTypeToEnum.Add(typeof(Nullable<decimal>), InnovatorDataType.decimal_);
            _dicTypeToEnum.Add(typeof(decimal), InnovatorDataType.decimal_);

            _dicTypeToEnum.Add(typeof (Nullable<double>), InnovatorDataType.float_);
            _dicTypeToEnum.Add(typeof(double), InnovatorDataType.float_);

            _dicTypeToEnum.Add(typeof(Nullable<int>), InnovatorDataType.integer_);
            _dicTypeToEnum.Add(typeof(int), InnovatorDataType.integer_);

            _dicTypeToEnum.Add(typeof(ItemObject), InnovatorDataType.item_);

            _dicTypeToEnum.Add(typeof(Nullable<MultilingualString>), InnovatorDataType.ml_string_);
            _dicTypeToEnum.Add(typeof(MultilingualString), InnovatorDataType.ml_string_);

            _dicTypeToEnum.Add(typeof (Nullable<MultiValueList<string>>), InnovatorDataType.mv_list_);
            _dicTypeToEnum.Add(typeof (Nullable<MultiValueList<XElement>>), InnovatorDataType.mv_list_);
            _dicTypeToEnum.Add(typeof(MultiValueList<string>), InnovatorDataType.mv_list_);
            _dicTypeToEnum.Add(typeof(MultiValueList<XElement>), InnovatorDataType.mv_list_);

            _dicTypeToEnum.Add(typeof(Nullable<Color>), InnovatorDataType.color_);
            _dicTypeToEnum.Add(typeof(Color), InnovatorDataType.color_);

            _dicTypeToEnum.Add(typeof (string), InnovatorDataType.string_);
        }

        private static InnovatorDataType GetInnovatorDataTypeByPropertyDefinition(IPropertyDefinition propertyDefinition)
        {
            Type t = propertyDefinition.PropertyType;
            InnovatorDataType dataType = InnovatorDataType.undefined;
            // The dictionary indexer throws KeyNotFoundException for a type that is not in the
            // table, so an unmapped real property type fails here instead of producing undefined.
            dataType = _dicTypeToEnum[t];
            return dataType;
        }

        #endregion

        #region PropertyInfo Overrides

        /// <summary>
        /// Returns false for every copy request and leaves propertyNewValue unchanged.
        /// </summary>
        protected internal override bool OnCopy(OnPropertyCopyEventData copyEventData, ref string propertyNewValue)
        {
            return false;
        }

        /// <summary>
        /// Reports false, so the property is not read as a column of its own table;
        /// PopulateQueryDataInfo reaches its value through joins instead.
        /// </summary>
        internal override bool CanBeSelectedFromDatabase()
        {
            return false;
        }

        internal override XmlElement GetItemCondition(ICache cache, XmlElement item)
        {
            XmlElement condition = (base.GetItemCondition(cache, item));
            PropertyInfo rPropInfo = GetRealPropertyInfo(cache);
            // Looks under the item's nested Item for the real property's Xpath. If that node
            // exists, the condition becomes its Item child, which is null when there is none;
            // otherwise the base condition is returned.
            XmlNode nd = item.SelectSingleNode("./Item/" + rPropInfo.Xpath);
            if (nd != null)
            {
                condition = (XmlElement)nd.SelectSingleNode("Item");
            }
            return condition;
        }

        // returns table alias for the foreign table
        private static string AddJoin(ICache cache, IInnovatorDatabase innovatorDatabase, string currentTableName,
                                      QueryDataInfo queryDataInfo, PropertyInfo foreignProperty,
                                      PropertyInfo dataSourceProperty)
        {
            // Joins from currentTableName to the table of the item type that owns foreignProperty,
            // matching on the column of the data-source property.
            ItemTypeInfo foreignItemType =
                cache.GetItemTypeFromCache(CriteriaType.Id, foreignProperty.Source_id);
            string foreignTableName = innovatorDatabase.GetTableName(foreignItemType);

            // The key is the table name plus the data-source property Id, so foreign properties
            // read through the same item property in the same table share one join. Example:
            // FkTables already holds 2 keys and this key is new, so the alias is fk2 and the key
            // is stored with value 2; a later lookup of the same key reuses fk2 without a second
            // join.
            string dataSourcePropertyKeyInFkTables = currentTableName + "_" + dataSourceProperty.Id;
            int id;
            if (!queryDataInfo.FkTables.TryGetValue(dataSourcePropertyKeyInFkTables, out id))
            {
                id = queryDataInfo.FkTables.Count;
            }

            string tableAlias = "fk" + id;
            if (!queryDataInfo.FkTables.ContainsKey(dataSourcePropertyKeyInFkTables))
            {
                AddJoinFromTable(queryDataInfo, currentTableName, dataSourceProperty.Name,
                                 foreignTableName, tableAlias);
                queryDataInfo.FkTables.Add(dataSourcePropertyKeyInFkTables, queryDataInfo.FkTables.Count);
            }

            // When the target is itself foreign, the method recurses with the new alias as the
            // current table. A chain of links therefore becomes consecutive joins, and the alias
            // of the last join is returned.
            if (foreignProperty.Data_type == InnovatorDataType.foreign_)
            {
                tableAlias = AddJoin(cache, innovatorDatabase, tableAlias, queryDataInfo,
                                     GetForeignPropertyInfo(cache, foreignProperty),
                                     foreignProperty.GetDataSourceProperty(cache));
            }

            return tableAlias;
        }

        /// <summary>
        /// Appends one LEFT JOIN to FromTables that matches currentTableName.currentColumnName to
        /// the alias's id column; LEFT keeps rows whose link is empty.
        /// </summary>
        private static void AddJoinFromTable(QueryDataInfo queryDataInfo, string currentTableName,
                                             string currentColumnName, string foreignTableNameOrClause,
                                             string foreignTableAlias)
        {
            StringBuilder builder = queryDataInfo.FromTables;
            builder.Append("\r\n");
            builder.Append(" LEFT JOIN ");
            builder.Append(foreignTableNameOrClause);
            builder.Append(" ");
            builder.Append(foreignTableAlias);
            builder.Append("\r\n");
            builder.Append(" ON ");
            builder.Append("(");
            builder.Append(currentTableName);
            builder.Append(".");
            builder.Append(currentColumnName);
            builder.Append(" = ");
            builder.Append(foreignTableAlias);
            builder.Append(".id");
            builder.Append(")");
        }

        protected internal override void PopulateQueryDataInfo(string tableName, QueryDataInfo queryDataInfo,
                                                               ICache cache, IDatabase db, IErrorLookup errorLookup)
        {
            PropertyInfo prop = GetRealPropertyInfo(cache);
            // Federated and md5 real properties add nothing to the query: no join and no selected
            // column.
            if (prop.Data_type == InnovatorDataType.federated_ || prop.Data_type == InnovatorDataType.md5_)
            {
                return;
            }

            // The join chain returns the alias of the table that holds the real value. The real
            // property then adds its select using that alias as the table and this property's Name
            // as the column alias.
            string foreignTableName = AddJoin(cache, db.InnDatabase, tableName, queryDataInfo,
                                              GetForeignPropertyInfo(cache),
                                              GetDataSourceProperty(cache));
            prop.PopulateQueryDataInfo(foreignTableName, Name, queryDataInfo, cache, db, errorLookup);
        }

        protected internal override string ConvertCriteriaToSqlClause(ICache cache, IInnovatorDatabase innovatorDatabase,
                                                                      IUtilities utilities, string tableName,
                                                                      string condition, string value,
                                                                      string languageCode,
                                                                      InnovatorDBCommandParameterCollection dbCmdParams)
        {
            string clause = "";
            PropertyInfo dataSourceProp = GetDataSourceProperty(cache);
            // Finds the foreign property on the data-source item type, the same lookup that
            // GetForeignPropertyInfo performs.
            PropertyInfo foreignProperty = cache.GetPropertyInfoByIdFromCache(dataSourceProp.Data_source,
                                                                              Foreign_property);

            ItemTypeInfo foreignItemType =
                cache.GetItemTypeFromCache(CriteriaType.Id, foreignProperty.Source_id);

            // The foreign property builds its criteria against the foreign table's actual name
            // rather than a join alias, because the result is used inside a standalone subquery.
            // An empty result leaves the clause empty.
            string foreignTableAlias = foreignProperty.ConvertCriteriaToSqlClause(cache, innovatorDatabase, utilities,
                                                                                  innovatorDatabase.
                                                                                      GetTableName(foreignItemType),
                                                                                  condition, value, languageCode,
                                                                                  dbCmdParams);
            if (!String.IsNullOrEmpty(foreignTableAlias))
            {
                // Example: table t, data-source property owner and foreign clause C give t.owner
                // IN (SELECT id FROM <foreign table> WHERE C). For the condition is null it
                // appends OR t.owner is null, because an IN test on a NULL column never matches.
                clause = tableName + "." + dataSourceProp.Name + " IN (SELECT id FROM " +
                         innovatorDatabase.GetTableName(foreignItemType) +
                         " WHERE " + foreignTableAlias + ") "
                         + (condition != "is null" ? "" : "OR " + tableName + "." + dataSourceProp.Name + " " + condition);
            }

            return clause;
        }

        private PropertyInfo GetForeignPropertyInfo(ICache cache)
        {
            return GetForeignPropertyInfo(cache, this);
        }

        /// <summary>
        /// Resolves one link: it takes propInfo's data-source property, then looks up the property
        /// whose id is propInfo.Foreign_property on that property's Data_source item type.
        /// </summary>
        private static PropertyInfo GetForeignPropertyInfo(ICache cache, PropertyInfo propInfo)
        {
            PropertyInfo dataSourcePropInfo = propInfo.GetDataSourceProperty(cache);
            return cache.GetPropertyInfoByIdFromCache(dataSourcePropInfo.Data_source, propInfo.Foreign_property);
        }

        internal override PropertyInfo GetRealPropertyInfo(ICache cache)
        {
            PropertyInfo foreignProperty = GetForeignPropertyInfo(cache);
            // Follows links until the property is no longer foreign, calling each next property's
            // own GetRealPropertyInfo.
            while (foreignProperty.Data_type == InnovatorDataType.foreign_)
            {
                foreignProperty = foreignProperty.GetRealPropertyInfo(cache);
            }

            return foreignProperty;
        }

        internal override XmlElement CreateXmlElement(CallContext cco, IInnovatorDataSet rs, bool selectIsEmpty,
                                                      XmlElement parentElement, string columnAlias)
        {
            XmlElement resultNd = null;
            PropertyInfo rPropInfo = GetRealPropertyInfo(cco.Cache);
            string foreignValue = rPropInfo.GetValueFromRecordSet(cco.Cache, rs, columnAlias);
            // An element is created unless select was empty and the value is null. The real
            // property builds it, but it is named after this foreign property.
            if (!selectIsEmpty || foreignValue != null)
            {
                resultNd = rPropInfo.XmlElement(parentElement, Name, true);
            }

            return resultNd;
        }

        internal override XmlElement RowToXml(CallContext cco, GetItemProxy.SelectedColumnInfo columnInfo,
                                              IInnovatorDataSet rs, XmlElement parentElement, bool selectIsEmpty,
                                              bool doExpand, ItemTypeInfo itemType, string columnAlias)
        {
            XmlElement resultNd = CreateXmlElement(cco, rs, selectIsEmpty, parentElement, columnAlias);
            // CreateXmlElement returns null when nothing should be written, so no value is set.
            if (resultNd == null)
            {
                return null;
            }

            PropertyInfo rPropInfo = GetRealPropertyInfo(cco.Cache);
            // The real property fills in the value, so the output follows that property's data
            // type.
            rPropInfo.RowToXmlSetValue(cco, itemType, resultNd, rs, columnAlias);

            return resultNd;
        }

        internal override ItemTypeInfo GetDataSourceItemType(ICache cache)
        {
            PropertyInfo rPropInfo = GetRealPropertyInfo(cache);
            // Reports the data-source item type of the real property at the end of the chain, not
            // the item type reached by the first link.
            return rPropInfo.GetDataSourceItemType(cache);
        }

        internal override string GetPropertyNameForItemObject()
        {
            // Uses this property's Name, not the real property's, so values appear under the
            // foreign property's name.
            return Name;
        }

        internal override IPropertyDefinition GetPropertyDefinition(CallContext cco, DataSetReaderOptions options)
        {
            // Reads the real property's definition and maps its CLR type back to an
            // InnovatorDataType. It then builds a new definition under this property's name,
            // always passing true as the second argument. Every case except item and string wraps
            // the type in Nullable.
            IPropertyDefinition realPropDef = GetRealPropertyInfo(cco.Cache).GetPropertyDefinition(cco, options);
            InnovatorDataType dataType = GetInnovatorDataTypeByPropertyDefinition(realPropDef);

            IPropertyDefinition result = null;
            string propertyName = GetPropertyNameForItemObject();

            switch (dataType)
            {
                case InnovatorDataType.boolean_:
                    result = new PropertyDefinition<Nullable<bool>>(propertyName, true);
                    break;
                case InnovatorDataType.date_:
                    result = new PropertyDefinition<Nullable<DateTime>>(propertyName, true);
                    break;
                case InnovatorDataType.integer_:
                    result = new PropertyDefinition<Nullable<int>>(propertyName, true);
                    break;
                case InnovatorDataType.decimal_:
                    result = new PropertyDefinition<Nullable<decimal>>(propertyName, true);
                    break;
                case InnovatorDataType.float_:
                    result = new PropertyDefinition<Nullable<double>>(propertyName, true);
                    break;
                case InnovatorDataType.item_:
                    result = new PropertyDefinition<ItemObject>(propertyName, true);
                    break;
                case InnovatorDataType.string_:
                    result = new PropertyDefinition<string>(propertyName, true);
                    break;
                case InnovatorDataType.mv_list_:
                    // Both list types map to mv_list_, so the original type decides the element
                    // type. A string list stays string-based; any other list, including an
                    // XElement list, becomes XElement-based.
                    if (realPropDef.PropertyType == typeof(Nullable<MultiValueList<string>>) || realPropDef.PropertyType == typeof(MultiValueList<string>))
                    {
                        result = new PropertyDefinition<Nullable<MultiValueList<string>>>(propertyName, true);
                    }
                    else
                    {
                        result = new PropertyDefinition<Nullable<MultiValueList<XElement>>>(propertyName, true);
                    }
                    break;
                case InnovatorDataType.ml_string_:
                    result = new PropertyDefinition<Nullable<MultilingualString>>(propertyName, true);
                    break;
                case InnovatorDataType.color_:
                    result = new PropertyDefinition<Nullable<Color>>(propertyName, true);
                    break;
            }
            return result;
        }

        internal override void PropertyValueToItemObject(ItemObject itemObj, CallContext cco,
                                                         DataSetReaderOptions options,
                                                         GetItemProxy.SelectedColumnInfo columnInfo,
                                                         InnovatorDataSet rs, ItemTypeInfo itemType,
                                                         string prop_name)
        {
            // The real property reads and stores the value, using prop_name exactly as passed in.
            GetRealPropertyInfo(cco.Cache).PropertyValueToItemObject(itemObj, cco, options, columnInfo, rs, itemType,
                                                                     prop_name);
        }
        #endregion
    }
}
