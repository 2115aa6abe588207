/*
 * Models properties that hold the id of another item. CreateDependentOnName is the factory: it
 * picks a system-property subclass by name, a variant for an empty data source, or this class. For
 * queries, PopulateQueryDataInfo adds one LEFT JOIN per property and table to the data-source item
 * type. It also adds three extra select columns: the linked item's keyed name, its item type name
 * and a permission value. When a row is read back, PropertyValueToItemObject and RowToXmlSetValue
 * use those columns. Permission 0 hides the linked id, 1 marks the result discover_only, and a
 * non-empty keyed name adds keyed_name and type, plus the type name for ItemType links.
 */
#region

using System;
using System.Globalization;
using System.Text;
using System.Xml;
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Generic;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using Aras.VisualBasic.CompilerServices;

#endregion

namespace Aras.Server.Core
{
    [Serializable]
    internal class ItemPropertyInfo : PropertyInfo
    {
        #region Member Fields

        /// <summary>
        /// Filled lazily by GetDataSourceItemType and reused afterwards, so later calls return the
        /// first lookup even when given a different cache.
        /// </summary>
        private ItemTypeInfo _dataSourceItemType;

        #endregion

        #region Constructors

        internal ItemPropertyInfo(IInnovatorDataSet rs)
            : base(rs)
        {
        }

        #endregion

        #region Member Functions

        internal static PropertyInfo CreateDependentOnName(IInnovatorDataSet rs)
        {
            // The name checks run before the data_source check, so a property named id becomes
            // IdSystemPropertyInfo even with an empty data source. Names are compared
            // case-sensitively.
            string propName = Conversions.ToString(rs["name", null]);
            PropertyInfo propertyInfo = null;
            if (propName == "permission_id")
            {
                propertyInfo = new PermissionIdSystemPropertyInfo(rs);
            }
            else if (propName == "config_id")
            {
                propertyInfo = new ConfigIdSystemPropertyInfo(rs);
            }
            else if (propName == "current_state")
            {
                propertyInfo = new CurrentStateSystemPropertyInfo(rs);
            }
            else if (propName == "data_source")
            {
                propertyInfo = new DataSourceSystemPropertyInfo(rs);
            }
            else if (propName == "id")
            {
                propertyInfo = new IdSystemPropertyInfo(rs);
            }
            else if (string.IsNullOrEmpty(Conversions.ToString(rs["data_source", null])))
            {
                propertyInfo = new ItemPropertyInfoEmptyDataSource(rs);
            }
            else
            {
                propertyInfo = new ItemPropertyInfo(rs);
            }

            return propertyInfo;
        }

        #endregion

        #region PropertyInfo Overrides

        protected internal override void PopulateQueryDataInfo(string currentTableName, string columnAlias,
                                                               QueryDataInfo queryDataInfo, ICache cache,
                                                               IDatabase db, IErrorLookup errorLookup)
        {
            // The base call runs first; without a Data_source, nothing more is added.
            base.PopulateQueryDataInfo(currentTableName, columnAlias, queryDataInfo, cache, db, errorLookup);

            if (string.IsNullOrEmpty(Data_source))
            {
                return;
            }

            // Stays null on this path, so the join here matches on the id column only.
            Func<string, string> extraJoinFunc = null;
            ItemTypeInfo dataSourceItemType = GetDataSourceItemType(cache);
            string dataSourceTableNameOrClause = db.InnDatabase.GetTableName(dataSourceItemType);

            string foreignTableAlias = "";
            // When the database gives no table for the data-source type, no join is made and the
            // alias stays empty. The keyed-name column is then selected as NULL and the permission
            // as the constant 9.
            if (dataSourceTableNameOrClause != null)
            {
                foreignTableAlias = JoinToForeignTableIfNecessary(currentTableName, dataSourceTableNameOrClause,
                                                                  queryDataInfo, extraJoinFunc);
            }


            // The item type name is selected as a quoted literal, because every row's link points
            // to the same data-source type.
            string itemTypeNameClause = ("'" + dataSourceItemType.Name + "'");
            AddSqlClauseToSelectKeyedName(columnAlias, foreignTableAlias, queryDataInfo);
            AddSqlClauseToSelectItemTypeName(columnAlias, itemTypeNameClause, queryDataInfo);
            AddSqlClauseToSelectPermissionValue(columnAlias, currentTableName, foreignTableAlias, queryDataInfo, cache,
                                                db, errorLookup);
        }

        internal void AddSqlClauseToSelectPermissionValue(string columnAlias, string currentTableName,
                                                          string foreignTableAlias,
                                                          QueryDataInfo queryDataInfo, ICache cache, IDatabase db,
                                                          IErrorLookup errorLookup)
        {
            // With no joined table there is nothing to check, so a literal 9 is selected. The
            // readers act only on 0 and 1, so this value triggers neither branch.
            if (string.IsNullOrEmpty(foreignTableAlias))
            {
                // permissions are OK because there is no source item
                queryDataInfo.SelectList.Add("9 AS " + GetAliasForPermissionColumn(columnAlias));
                return;
            }

            AddPermissionsCheck(currentTableName, columnAlias, foreignTableAlias, queryDataInfo, cache, db,
                                errorLookup);
        }

        internal void AddSqlClauseToSelectItemTypeName(string columnAlias, string itemTypeNameClause,
                                                       QueryDataInfo queryDataInfo)
        {
            queryDataInfo.SelectList.Add(itemTypeNameClause + " AS " + GetAliasForTypeColumn(columnAlias));
        }

        internal void AddSqlClauseToSelectKeyedName(string columnAlias, string foreignTableAlias,
                                                    QueryDataInfo queryDataInfo)
        {
            string keyedNameClause = null;
            // Even without an alias, the keyed-name column is selected as NULL so that readers
            // always find it.
            if (string.IsNullOrEmpty(foreignTableAlias))
            {
                keyedNameClause = "NULL AS ";
            }
            else
            {
                keyedNameClause = (foreignTableAlias + ".keyed_name AS ");
            }

            keyedNameClause += GetAliasForKeyedNameColumn(columnAlias);
            queryDataInfo.SelectList.Add(keyedNameClause);
        }


        /// <summary>
        /// Virtual so that subclasses can change the check. This version selects the
        /// discover-permission clause under the permission column alias.
        /// </summary>
        protected virtual void AddPermissionsCheck(string currentTableName, string columnAlias,
                                                   string dataSourceTableAlias, QueryDataInfo queryDataInfo, ICache cache,
                                                   IDatabase db, IErrorLookup errorLookup)
        {
            string canDiscoverClause = GetDiscoverPermissionsSqlClause(cache, db.InnDatabase, queryDataInfo,
                                                                       dataSourceTableAlias);
            queryDataInfo.SelectList.Add(canDiscoverClause + " AS " + GetAliasForPermissionColumn(columnAlias));
        }

        internal virtual string GetDiscoverPermissionsSqlClause(ICache cache, IInnovatorDatabase innovatorDatabase,
                                                                QueryDataInfo queryDataInfo, string dataSourceTableAlias)
        {
            // Builds the clause from the data-source item type and the join alias, passing the
            // query's can-get and can-discover parameter names.
            return Permissions.GetDiscoverPermissionsClause(GetDataSourceItemType(cache), dataSourceTableAlias,
                                                     queryDataInfo.DbParamNmCanGet, queryDataInfo.DbParamNmCanDiscover,
                                                     false, queryDataInfo);
        }

        protected virtual string JoinToForeignTableIfNecessary(string currentTableName,
                                                               string dataSourceTableNameOrClause,
                                                               QueryDataInfo queryDataInfo, Func<string, string> extraJoinClauseFunc)
        {
            // The key is the table name plus this property's Id, so a repeat call for the same
            // property and table reuses the alias without a new join. Example: FkTables holds 3
            // keys and this key is new, so alias fk3 is used and the key is stored with value 3.
            string keyInFkTables = currentTableName + "_" + Id;
            int id;
            if (!queryDataInfo.FkTables.TryGetValue(keyInFkTables, out id))
            {
                id = queryDataInfo.FkTables.Count;
            }

            string tableAlias = "fk" + id;
            if (!queryDataInfo.FkTables.ContainsKey(keyInFkTables))
            {
                string extraJoinClause = null;
                // The extra-clause builder receives the alias so it can refer to the joined table.
                if(extraJoinClauseFunc != null)
                {
                    extraJoinClause = extraJoinClauseFunc(tableAlias);
                }
                
                AddJoinFromTable(queryDataInfo, currentTableName, dataSourceTableNameOrClause,
                                 tableAlias, extraJoinClause);
                queryDataInfo.FkTables.Add(keyInFkTables, queryDataInfo.FkTables.Count);
            }

            return tableAlias;
        }

        internal virtual void AddJoinFromTable(QueryDataInfo queryDataInfo, string currentTableName,
                                               string foreignTableNameOrClause,
                                               string foreignTableAlias, string extraJoinClause)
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
            // Any extra clause comes first, followed by AND, and then the match of
            // currentTableName.Name to the alias's id column.
            if (!String.IsNullOrEmpty(extraJoinClause))
            {
                builder.Append(extraJoinClause);
                builder.Append(" AND ");
            }

            builder.Append(currentTableName);
            builder.Append(".");
            builder.Append(Name);
            builder.Append(" = ");
            builder.Append(foreignTableAlias);
            builder.Append(".id");
            builder.Append(")");
        }

        private string GetPropertyValue(string propertyName, string itemId, IGetItemProxy getItem)
        {
            XmlDocument inBody = XML.CreateNewXMLDocument();
            XmlDocument outdom = XML.CreateNewXMLDocument();
            // Quotes are doubled for the where literal, then the id is XML-escaped for the
            // attribute value. Example: a'b becomes a''b, then a&apos;&apos;b.
            string safeItemId = itemId == null ? null : System.Security.SecurityElement.Escape(itemId.Replace("'", "''"));
            // Requests only keyed_name of the item with that id from the Data_source item type.
            inBody.LoadXml(string.Format(System.Globalization.CultureInfo.InvariantCulture,"<Item typeId=\"{0}\" action=\"get\" select=\"keyed_name\" where=\"id='{1}'\" />", Data_source, safeItemId));
            getItem.GetItemInternal(inBody, outdom);

            // A fault returns null, which callers treat as having no value.
            if (XML.HasAnyFault(outdom))
            {
                return null;
            }

            // Reads the named property from Result/Item under a SOAP Body element, accepting
            // either the envelope namespace or no namespace.
            return XML.GetNodeElement(outdom, "*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item/" + propertyName);
        }

        internal override string GetPropertyStringForError(XmlElement faultDom, IGetItemProxy getItem)
        {
            // Takes the linked id from the fault element named after this property and returns the
            // label followed by the quoted keyed name. If the lookup returns null, it falls back
            // to the base text.
            string fieldId = XML.GetNodeElement(faultDom, Name);
            string fieldName = GetPropertyValue("keyed_name", fieldId, getItem);
            if (fieldName == null)
            {
                return base.GetPropertyStringForError(faultDom, getItem);
            }
            return GetLabel() + " '" + fieldName + "'";
        }

        protected internal override string ConvertCriteriaToSqlClause(ICache cache, IInnovatorDatabase innovatorDatabase,
                                                                      IUtilities utilities, string tableName,
                                                                      string condition, string value,
                                                                      string languageCode,
                                                                      InnovatorDBCommandParameterCollection dbCmdParams)
        {
            string paramName = GetUniqueParamName(innovatorDatabase, tableName, dbCmdParams);
            string where = value;
            string inClause = value;
            // For in and not in, in any letter case, the database may turn the list into one text
            // parameter plus a replacement clause. Otherwise the raw comma list is passed on.
            // Other conditions pass the value unchanged.
            if (String.Equals(condition, "in", StringComparison.OrdinalIgnoreCase) || String.Equals(condition, "not in", StringComparison.OrdinalIgnoreCase))
            {
                if (innovatorDatabase.IsIdListStandard(ref value, paramName, ref inClause))
                {
                    dbCmdParams.Add(paramName, InnovatorDataType.text_, value);
                    where = inClause;
                }
                else
                {
                    where = value; //value is id1,id2,id3...
                }

            }

            return base.ConvertCriteriaToSqlClause(cache, innovatorDatabase, utilities, tableName, condition, where,
                                                   languageCode, dbCmdParams);
        }

        internal override void PropertyValueToItemObject(ItemObject itemObj, CallContext cco, DataSetReaderOptions options, GetItemProxy.SelectedColumnInfo columnInfo, InnovatorDataSet rs, ItemTypeInfo itemType, string prop_name)
        {
            object propId = rs[GetColumnAlias(prop_name), null];
            bool isNull = propId == null;
            string strPropId = Conversions.ToString(propId);

            ItemObject propItemObj = new ItemObject();
            // With SelectIsEmpty set, a null id leaves the property untouched.
            if (options.HasFlag(DataSetReaderOptions.SelectIsEmpty) && isNull)
            {
                return;
            }
            if (!isNull)
            {
                propItemObj.Attributes["id"] = Conversions.ToString(propId);
            }

            Property<ItemObject> prop = (Property<ItemObject>)itemObj.Property(prop_name);
            int permissionVal = GetPermissionValue(rs, prop_name);
            // Permission 0 hides the link. A non-null id becomes an empty ItemObject with is_null
            // 0, so the link's presence shows but its id does not. A null id gets is_null 1 and
            // processing continues, ending with a null value.
            if (permissionVal == 0)
            {
                if (!isNull)
                {
                    prop.Attributes["is_null"] = "0";
                    prop.Value = new ItemObject();
                    return;
                }
                prop.Attributes["is_null"] = "1";
                if (!options.HasFlag(DataSetReaderOptions.SelectIsEmpty))
                {
                    prop.Value = null;
                }
            }
            string typeName = Conversions.ToString(rs[GetAliasForTypeColumn(prop_name), ""]);
            string keyedName = Conversions.ToString(rs[GetAliasForKeyedNameColumn(prop_name), ""]);
            // Keyed name and type are set only when a keyed name was selected. For links to
            // ItemType, except on the id property itself, the linked type's name is added from the
            // cache when it is found there.
            if (!string.IsNullOrEmpty(keyedName))
            {
                propItemObj.Attributes["keyed_name"] = keyedName;
                propItemObj.Attributes["type"] = typeName;
                if (typeName == "ItemType" && Name != "id")
                {
                    ItemTypeInfo itemTypeObj = cco.Cache.TryGetItemTypeFromCache(CriteriaType.Id, strPropId);
                    if (itemTypeObj != null)
                    {
                        propItemObj.Attributes["name"] = itemTypeObj.Name;
                    }
                }
            }

            // Permission 1 marks the link discover_only; on the id property the owning item is
            // marked too.
            if (permissionVal == 1)
            {
                if (Name == "id")
                {
                    itemObj.Attributes["discover_only"] = "1";
                }

                if (!isNull)
                {
                    propItemObj.Attributes["discover_only"] = "1";
                }
            }

            // propItemObj, with any attributes set above, is stored only when the id is non-null.
            itemObj.Property(prop_name).SetValue(!isNull ? propItemObj : null);
        }

        internal override void RowToXmlSetValue(CallContext cco, ItemTypeInfo itemType, XmlElement resultNd,
                                                IInnovatorDataSet rs, string columnAlias)
        {

            base.RowToXmlSetValue(cco, itemType, resultNd, rs, columnAlias);
            // The base call writes the value first; a null resultNd means there is nothing to
            // adjust.
            if (resultNd == null)
            {
                return;
            }

            int permissionVal = GetPermissionValue(rs, columnAlias);
            // Permission 0 strips a non-null element of its content and attributes, keeping only
            // is_null 0. An element already marked is_null 1 is left as it is.
            if (permissionVal == 0)
            {
                if (resultNd.GetAttribute("is_null") != "1")
                {
                    resultNd.RemoveAll();
                    resultNd.SetAttribute("is_null", "0");
                }

                return;
            }

            // The value read for this column is used as the item type id when looking up an
            // ItemType name.
            string propertyValue = GetValueFromRecordSet(cco.Cache, rs, columnAlias);
            string typeName = Conversions.ToString(rs[GetAliasForTypeColumn(columnAlias), ""]);
            string keyedName = Conversions.ToString(rs[GetAliasForKeyedNameColumn(columnAlias), ""]);
            if (!string.IsNullOrEmpty(keyedName))
            {
                resultNd.SetAttribute("keyed_name", keyedName);
                resultNd.SetAttribute("type", typeName);
                if (typeName == "ItemType" && Name != "id")
                {
                    ItemTypeInfo itemTypeObj = cco.Cache.TryGetItemTypeFromCache(CriteriaType.Id, propertyValue);
                    if (itemTypeObj != null)
                    {
                        resultNd.SetAttribute("name", itemTypeObj.Name);
                    }
                }
            }

            if (permissionVal == 1)
            {
                // For the id property, the parent item element is marked discover_only as well.
                if (Name == "id")
                {
                    ((XmlElement) resultNd.ParentNode).SetAttribute("discover_only", "1");
                }
                if (resultNd != null) resultNd.SetAttribute("discover_only", "1");
            }
        }

        internal override int GetPermissionValue(IInnovatorDataSet rs, string columnAlias)
        {
            // Read from the _$_permission column as an integer.
            return Conversions.ToInteger(rs[GetAliasForPermissionColumn(columnAlias), 0]);
        }

        internal virtual string GetAliasForTypeColumn(string columnName)
        {
            // These three suffixes name the extra columns that PopulateQueryDataInfo adds beside
            // the property's own column alias.
            return GetColumnAlias(columnName) + "_$_type";
        }

        internal virtual string GetAliasForKeyedNameColumn(string columnName)
        {
            return GetColumnAlias(columnName) + "_$_keyed_name";
        }

        internal virtual string GetAliasForPermissionColumn(string columnName)
        {
            return GetColumnAlias(columnName) + "_$_permission";
        }

        #endregion

        internal override string GetPropertyNameForItemObject()
        {
            return Name;
        }

        internal override IPropertyDefinition GetPropertyDefinition(CallContext cco, DataSetReaderOptions options)
        {
            string propertyName = GetPropertyNameForItemObject();
            // Nullable unless the property is required.
            return new PropertyDefinition<ItemObject>(propertyName, !Is_required);
        }

        internal override ItemTypeInfo GetDataSourceItemType(ICache cache)
        {
            // Only a null Data_source returns null. Any other value, including an empty string, is
            // looked up and cached.
            if (Data_source == null)
            {
                return null;
            }

            return _dataSourceItemType ?? (_dataSourceItemType = cache.GetItemTypeFromCache(CriteriaType.Id, Data_source));
        }
    }
}
