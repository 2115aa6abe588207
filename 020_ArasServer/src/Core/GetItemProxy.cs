using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using Aras.IOM;
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Generic;
using Aras.Server.Core.ObjectModel.Serialization;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using Aras.Server.Security;
using Aras.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using System.Linq;

namespace Aras.Server.Core
{
	/// <summary>
	/// Instances are created only with a CallContext. CCO, InnDatabase and CreateXMLDocument are
	/// not declared here and come from the CCProxy base. Several nested requests go through
	/// CCO.GetItem rather than this instance, so they take the GetItem proxy that the context
	/// exposes.
	/// </summary>
	public class GetItemProxy : CCProxy, IGetItemProxy
	{
        internal GetItemProxy(CallContext callContext) : base(callContext) { }

        #region getItem
        #region IGetItemProxy methods

        /// <summary>
        /// The IGetItemProxy members are explicit implementations that only forward to the internal
        /// methods; the string[] idlist converts implicitly to the IList&lt;string&gt; parameter of
        /// the internal GetItem.
        /// </summary>
        XmlDocument IGetItemProxy.GetItem(ItemTypeInfo itemType, string[] idlist, string selectAttr, string serverEvent, string language, string levels)
        {
            return GetItem(itemType, idlist, selectAttr, serverEvent, language, levels);
        }

        void IGetItemProxy.GetSingleItem(string itemTypeName, string itemId, string selectProperties, XmlDocument outDom)
        {
            GetSingleItem(itemTypeName, itemId, selectProperties, outDom);
        }

        QueryDataInfo IGetItemProxy.GetSelectSql(ItemTypeInfo itemType, XmlElement item, bool maxGeneration, bool ignorePermissions)
        {
            return GetSelectSql(itemType, item, maxGeneration, ignorePermissions);
        }

        #endregion

        /// <summary>
        /// Derives the column list from the criteria's own attributes (stdProps, select,
        /// config_path, language) exactly as a full get does, works out the effective permission
        /// flag, and hands both to the overload below, so a caller that only wants the SQL text
        /// gets the same column and permission rules.
        /// </summary>
        internal QueryDataInfo GetSelectSql(ItemTypeInfo itemType, XmlElement item, bool maxGeneration, bool ignorePermissions)
        {
            // stdProps is compared without regard to case; only the value "0" excludes the system
            // item-typed columns in GetColumnsToSelect.
            bool excludeStdProps =String.Equals(item.GetAttribute("stdProps"), "0",StringComparison.OrdinalIgnoreCase);
            string select      = item.GetAttribute("select");
            string configPath  = item.GetAttribute("config_path");
            IList<SubSelect> props2Select = GetPropsToSelect(itemType.Name, select, configPath);
            List<string> languages2Select = GetLanguagesToSelect(item.GetAttribute("language"));
            List<SelectedColumnInfo> columnsInfo = GetColumnsToSelect(itemType, props2Select, languages2Select, excludeStdProps); 

            // The flag passed on is the effective one: true when forced by the caller, for a
            // dependent relationship type that uses source access, or for a member of the super
            // user identity.
            bool ignorePermission = DoIgnorePermissionsOnGet(ignorePermissions, itemType);

            // if a generation attribute is passed use it to select the specific generation ignoring any other attributes.
            string generationStr = XML.GetNodeElement(item, "generation"); 
            if (!String.IsNullOrEmpty(generationStr))
                maxGeneration = false;
            return GetSelectSql(itemType, item, maxGeneration, ignorePermission, columnsInfo);
        }

        /// <summary>
        /// Builds the statement inside queryDataInfo.FromTables in a fixed order: FROM table; each
        /// column adds its part; BuildWhereCondition and the permission helpers register
        /// conditions; the SELECT list is then inserted at position 0; finally WHERE, the can-get
        /// check and ORDER BY are appended. With withoutOrder the ORDER BY is not generated, and
        /// whatever queryDataInfo.OrderBy already holds is still appended. The returned object
        /// keeps the parameters and the can-get and show-permission clauses that the counting
        /// queries use later.
        /// </summary>
        internal QueryDataInfo GetSelectSql(ItemTypeInfo itemType, XmlElement item, bool maxGeneration, bool ignorePermissions, IList<SelectedColumnInfo> allColumnsInfo, bool withoutOrder = false)
        {
            Cache cache = CCO.Cache;
            InnovatorDatabase innovatorDatabase = CCO.DB.InnDatabase;

            // A single QueryDataInfo holds the select list, where terms, permission clause lists
            // and the parameter collection; every helper below writes into it, so parameter names
            // must be unique across all of them.
            var queryDataInfo = new QueryDataInfo(cache, CCO.Variables, innovatorDatabase, itemType, allColumnsInfo);
            var dbParams      = queryDataInfo.DbCommandParameters;

            string tableName = innovatorDatabase.GetTableName(itemType);

            //build needed select
            queryDataInfo.FromTables.Append(" FROM ");
            queryDataInfo.FromTables.Append(tableName);

            // Each selected column, including the hidden source columns added for foreign
            // properties, receives the table name and the shared queryDataInfo to add what it
            // needs; SelectList is read only after this loop, at the SELECT step.
            for (var i = 0; i <= allColumnsInfo.Count - 1; i++)
            {
                SelectedColumnInfo columnInfo = allColumnsInfo[i];
                columnInfo.Prop.PopulateQueryDataInfo(tableName, queryDataInfo, cache, CCO.DB, CCO.ErrorLookup);
            }

            // Adds the generation, id or idlist, criteria and client where terms to
            // WhereConditions and binds their parameters in the shared collection.
            BuildWhereCondition(item, itemType, innovatorDatabase, cache, CCO.Utilities, queryDataInfo, maxGeneration);
            
            string condition4Perm = "";
            // The cache supplies the permissions whose rules already allow can_get on this item
            // type; a row whose permission_id is one of them passes without evaluating the per-row
            // discover clause. The parameter name ends with the current parameter count, e.g.
            // "@perms_having_can_get7" when seven parameters already exist, which keeps it
            // distinct from earlier names.
            PermissionsList PermList = cache.GetAllowedPermissionsListFromCache(itemType.Id);
            IList<string> PermIDs = PermList.GetAllowingCanGet();
            if (PermIDs.Count > 0)
            {
                ItemCriteria ic = new ItemCriteria(CCO.ErrorLookup, tableName + ".permission_id", PermIDs);
                ic.ParamName = "@perms_having_can_get" + queryDataInfo.DbCommandParameters.Count;
                dbParams.Add(ic);
                // The trailing " OR " lets this text be prefixed inside the check, e.g.
                // "(<table>.permission_id IN (...) OR <discover clause> > 0)". The prefix stays
                // empty when no permission grants can_get outright.
                condition4Perm = ic.SqlClause + " OR ";
            }
            
            // Adds nothing when permissions are ignored; otherwise it registers the can-get clause
            // and the permission-warning clause that the counting queries of
            // GetItem_DefaultImplementation use.
            PopulateQueryDataInfoWithCanGetPermissionsCheck(queryDataInfo, innovatorDatabase, ignorePermissions, itemType, condition4Perm);

            //если указан атрибут source_id, то отдаём только связи
            string sourceId = item.GetAttribute("source_id");
            // A source_id attribute keeps only items that appear as RELATED_ID in a row of the
            // relationship_type table whose SOURCE_ID is the given id, that is, items reached from
            // that source through that relationship type. The same term goes into both permission
            // clause lists so the counting queries see the same rows.
            if (!String.IsNullOrEmpty(sourceId))
            {
                string rt = item.GetAttribute("relationship_type");
                string sourceIdParamName = innovatorDatabase.GetUniqueParameterName(rt, sourceId, dbParams);
                dbParams.Add(sourceIdParamName, InnovatorDataType.item_).Value = sourceId;
                // A bracketed name such as "[My Rel]" is unwrapped before the table lookup, while
                // the parameter name above was made from the raw attribute value.
                if (rt.StartsWith("[", StringComparison.Ordinal) && rt.EndsWith("]", StringComparison.Ordinal))
                    rt = rt.Substring(1, rt.Length-2);
                string whereByRtAndSourceId = tableName + ".[ID] IN (SELECT [RELATED_ID] FROM " + innovatorDatabase.GetTableName(rt) + " WHERE [SOURCE_ID]=" + sourceIdParamName + ")";
                queryDataInfo.WhereConditions.Add(whereByRtAndSourceId);
                queryDataInfo.CanGetCheckClause.Add(whereByRtAndSourceId);
                queryDataInfo.ShowPermissionsCheckClause.Add(whereByRtAndSourceId);
            }

            //select
            string selectClause = "SELECT \r\n" + string.Join(",\r\n", queryDataInfo.SelectList);
            // The two inserts at position 0 run in reverse order, so the text reads "SELECT
            // \r\n<col1>,\r\n<col2>" + CRLF + " FROM <table>..."; the columns come from SelectList
            // as filled by the column loop.
            queryDataInfo.FromTables.Insert(0, "\r\n");
            queryDataInfo.FromTables.Insert(0, selectClause);

            queryDataInfo.FromTables.Append("\r\n");

            //where
            if (queryDataInfo.WhereConditions.Count > 0)
            {
                // Every collected condition is joined with AND, e.g. two terms give " WHERE c1 AND
                // c2"; with none the WHERE keyword is omitted and the permission block below opens
                // it itself.
                queryDataInfo.FromTables.Append(" WHERE ");
                queryDataInfo.FromTables.Append(string.Join(" AND ", queryDataInfo.WhereConditions));
            }

            
            // When permissions are ignored this block adds no permission condition.
            if (!ignorePermissions && queryDataInfo.CanGetCheckClause.Count > 0)
            {
                // The permission check must join with AND after an existing WHERE, or open the
                // WHERE itself when no other condition was added.
                if (queryDataInfo.WhereConditions.Count > 0)
                    queryDataInfo.FromTables.Append(" AND ");
                else
                    queryDataInfo.FromTables.Append(" WHERE ");

                // The appended check is built again through GetDiscoverPermissionsClause2 with the
                // same condition4Perm prefix; the CanGetCheckClause entries collected above are
                // not reused here and stay reserved for the count queries.
                string tmp = Permissions.GetDiscoverPermissionsClause2(cache, innovatorDatabase, itemType, null /*engine*/, queryDataInfo);
                string itemCanGetCheckClause = string.Format(CultureInfo.InvariantCulture, "({0}{1} > 0)", condition4Perm, tmp);
                queryDataInfo.FromTables.Append(itemCanGetCheckClause);
            }

            // The ORDER BY text is kept on queryDataInfo as well as appended, because the paged
            // execution in GetItem_DefaultImplementation receives it separately.
            if (!withoutOrder)
            {
                queryDataInfo.OrderBy = GenerateOrderBy(item, itemType, innovatorDatabase, cache);
            }

            queryDataInfo.FromTables.Append(queryDataInfo.OrderBy);
            return queryDataInfo;
        }

        /// <summary>
        /// A non-empty orderBy attribute wins over order_by. The chosen value is adjusted for
        /// multilingual columns and then turned into the final clause by the item type, which also
        /// decides what an empty value produces.
        /// </summary>
        private static string GenerateOrderBy(XmlElement item, ItemTypeInfo itemType, IInnovatorDatabase innovatorDatabase, Cache cache)
        {
            var orderBy = item.GetAttribute("orderBy");
            if (String.IsNullOrEmpty(orderBy))
                orderBy = item.GetAttribute("order_by");
            orderBy = I18NHelper.TransformWhereOrOrderByClause(itemType, orderBy, true);
            return itemType.GetOrderByClause(innovatorDatabase, cache, orderBy);
        }

        /// <summary>
        /// Registers the row filters for one query: criteria from the Item's child elements, an
        /// optional date-based generation condition, then either is_current or the id/idlist
        /// filter, and finally the client's where attribute. Every term goes into
        /// queryDataInfo.WhereConditions and is later joined with AND.
        /// </summary>
        private void BuildWhereCondition(XmlElement item, ItemTypeInfo itemType, InnovatorDatabase innovatorDatabase, Cache cache
            , IUtilities utilities, QueryDataInfo queryDataInfo, bool maxGeneration)
        {
            string itemId = item.GetAttribute("id");
            string listOfItemIds = item.GetAttribute("idlist");

            var dbParams = queryDataInfo.DbCommandParameters;
            string tableName = innovatorDatabase.GetTableName(itemType);

            //generate condition of item
            string itemCondition = "";
            // Child-element criteria are evaluated only when the request names neither id nor
            // idlist; with either attribute present, the child elements add no filter.
            if (string.IsNullOrEmpty(itemId) && string.IsNullOrEmpty(listOfItemIds))
                itemCondition = GetCondition(cache, innovatorDatabase, utilities, item, itemType, " AND ", queryDataInfo);

            // Yields a per-config generation condition only for Released, Effective, or Latest
            // with a queryDate on a versionable type when maxGeneration is set; it receives
            // itemCondition so the same criteria also apply inside its subquery.
            string conditionForReleasedEffectiveOrLatestProps = GetConditionForReleasedEffectiveOrLatestProps(
                innovatorDatabase, utilities, itemType, item, itemId, maxGeneration, itemCondition, dbParams);

            // The date condition already picks one generation per config, so is_current must not
            // also be required. Resetting maxGeneration locally sends control to the id/idlist
            // branch below.
            if (!String.IsNullOrEmpty(conditionForReleasedEffectiveOrLatestProps))
            {
                maxGeneration = false;
                queryDataInfo.WhereConditions.Add(conditionForReleasedEffectiveOrLatestProps);
            }

            // is_current = 1 takes the place of the id and idlist filters. GetItemInternal sets
            // maxGeneration only when neither id nor idlist nor an id child is given, so for those
            // requests the two never meet.
            if (maxGeneration && itemType.Is_versionable)
            { /* condition is false only if condition for released or effective or latest props is false */
                queryDataInfo.WhereConditions.Add(tableName + ".[is_current] = @is_current");
                dbParams.Add("@is_current", InnovatorDataType.boolean_, "1");
            }
            else
            {
                // The parameter name is made unique against those already in the shared
                // collection, because permission and column parameters were added earlier in the
                // same query.
                string parameterName = innovatorDatabase.GetUniqueParameterName(tableName, "id", dbParams);
                if (!String.IsNullOrEmpty(listOfItemIds))
                {
                    var ccp = listOfItemIds;
                    // IsIdListStandard checks the comma list and returns its escaped form in ccp;
                    // a non-standard list throws ArgumentException before any SQL runs. The raw
                    // list is also bound as a text parameter, while the IN clause itself is built
                    // from the escaped ccp.
                    if (innovatorDatabase.IsIdListStandard(ref listOfItemIds, parameterName, ref ccp))
                        dbParams.Add(parameterName, InnovatorDataType.text_).Value = listOfItemIds;
                    else
                        throw new ArgumentException("Corrupted db. Non standard IDList=" + listOfItemIds);
                    /* idlist is checked to eliminate any potential for Sql Injections. */
                    queryDataInfo.WhereConditions.Add(tableName + ".id IN (" + ccp /* ccp is escaped idlist. */ + ") ");
                }
                else if (!string.IsNullOrEmpty(itemId))
                {
                    // A single id is bound as an item_ parameter and compared with =.
                    dbParams.Add(parameterName, InnovatorDataType.item_).Value = itemId;
                    queryDataInfo.WhereConditions.Add(tableName + ".id = " + parameterName);
                }
            }

            // The criteria term comes after the generation and id terms; for an id request it is
            // empty, because GetCondition was not called.
            if (!String.IsNullOrEmpty(itemCondition))
            {
                queryDataInfo.WhereConditions.Add(itemCondition);
            }

            //where clause specified by client
            string whereCondition = I18NHelper.TransformWhereOrOrderByClause(itemType, item.GetAttribute("where"));
            // The client where attribute is first adjusted for multilingual column names, then
            // validated and escaped by WhereClauseHelper, and becomes one more AND term; an empty
            // attribute adds nothing.
            if (!string.IsNullOrEmpty(whereCondition))
                queryDataInfo.WhereConditions.Add(utilities.WhereClauseHelper.ValidateAndEscapeWhereClause(whereCondition));
        }

        /// <summary>
        /// Adds two clauses of the form "(&lt;extra&gt;&lt;clause&gt; &gt; 0)": one for can-get,
        /// built with the can-get and can-discover parameter names, and one for the permission
        /// warning, which passes the warning parameter name in both places. With extra "" a clause
        /// reads "(&lt;clause&gt; &gt; 0)"; with condition4Perm it reads "(&lt;perm IN&gt; OR
        /// &lt;clause&gt; &gt; 0)". When permissions are ignored both lists stay empty.
        /// </summary>
        private static void PopulateQueryDataInfoWithCanGetPermissionsCheck(QueryDataInfo queryDataInfo, IInnovatorDatabase innovatorDatabase,
            bool ignorePermissions, ItemTypeInfo itemType, string additionalPermisCheck)
        {
            if (ignorePermissions)
                return;

            var tableName = innovatorDatabase.GetTableName(itemType);

            var itemCanGetCheckClause = Permissions.GetDiscoverPermissionsClause(itemType, tableName, queryDataInfo.DbParamNmCanGet,
                                                                                 queryDataInfo.DbParamNmCanDiscover, true, queryDataInfo);
            queryDataInfo.CanGetCheckClause.Add(string.Format(CultureInfo.InvariantCulture, "({0}{1} > 0)", additionalPermisCheck, itemCanGetCheckClause));


            //query for permissions warning
            itemCanGetCheckClause = Permissions.GetDiscoverPermissionsClause(itemType, tableName, queryDataInfo.DbParamNmShowPermissionsWarning,
                                                                             queryDataInfo.DbParamNmShowPermissionsWarning, true, queryDataInfo);
            queryDataInfo.ShowPermissionsCheckClause.Add(string.Format(CultureInfo.InvariantCulture, "({0}{1} > 0)", additionalPermisCheck, itemCanGetCheckClause));
        }

        /// <summary>
        /// Returns "" unless maxGeneration is set on a versionable type and queryType is Released
        /// or Effective, or Latest with a queryDate. Otherwise the condition keeps, for each
        /// config_id, only the highest generation whose date column is not after the query date,
        /// and also requires the returned row itself to pass that date test.
        /// </summary>
        private static string GetConditionForReleasedEffectiveOrLatestProps(IInnovatorDatabase innovatorDatabase, IUtilities utilities,
            ItemTypeInfo itemType, XmlElement item, string itemId, bool maxGeneration, string itemCondition, InnovatorDBCommandParameterCollection dbParams)
        {
            if (!maxGeneration || !itemType.Is_versionable)
                return "";

            string conditionForReleaseedOrLatestProps = "";

            string queryType = item.GetAttribute("queryType");
            string queryDate = item.GetAttribute("queryDate");
            if (!string.IsNullOrEmpty(queryType) && (
                    (string.Equals(queryType, "Released", StringComparison.Ordinal) || string.Equals(queryType, "Effective", StringComparison.Ordinal))
                    || (string.Equals(queryType, "Latest", StringComparison.Ordinal) && !String.IsNullOrEmpty(queryDate))))
            {
                string tableName = innovatorDatabase.GetTableName(itemType);

                string columnNm = "";
                // Latest compares the modification date, Released the release_date and Effective
                // the effective_date; queryType is matched exactly, so other spellings never reach
                // this block.
                if (Operators.CompareString(queryType, "Latest", false) == 0)
                    columnNm = "modified_on";
                else if (Operators.CompareString(queryType, "Released", false) == 0)
                    columnNm = "release_date";
                else if (Operators.CompareString(queryType, "Effective", false) == 0)
                    columnNm = "effective_date";

                // "Released" and "Effective" without a queryDate use the current UTC time.
                var queryDateAsDt = new DateTime();
                // ParseDate receives the item type, item, id and column name, so its parsing and
                // any error refer to that column. The UtcNow branch serves only Released and
                // Effective, because Latest reaches this block only with a queryDate.
                if (!String.IsNullOrEmpty(queryDate))
                    queryDateAsDt = utilities.ParseDate(itemType, item, itemId, columnNm, queryDate);
                else
                    queryDateAsDt = DateTime.UtcNow;

                string queryDateParamName = innovatorDatabase.GetUniqueParameterName(tableName, columnNm, dbParams);
                // For Latest the date is modified_on falling back to created_on through the
                // null-replacement function that sqlNull() names, so a row never modified uses its
                // creation date. The __table__ placeholder is replaced twice below: once with the
                // subquery alias and once with the outer table.
                if (string.Equals(columnNm, "modified_on", StringComparison.Ordinal))
                    columnNm = innovatorDatabase.sqlNull() + "(__table__.[modified_on], __table__.[created_on])";
                else
                    columnNm = "__table__." + columnNm;

                string wherePart = null;
                // Effective also requires is_released = 1 and either no superseded_date or one
                // later than the query date, so a generation superseded by that date is not
                // effective. Released and Latest only compare the date column.
                if (string.Equals(queryType, "Effective", StringComparison.Ordinal))
                {
                    wherePart = columnNm + " <= " + queryDateParamName + " AND __table__.[is_released]=@is_released"
                        + " AND (__table__.[superseded_date] IS NULL OR __table__.[superseded_date]>" + queryDateParamName + ")";
                    dbParams.Add(queryDateParamName, InnovatorDataType.date_, queryDateAsDt);
                    dbParams.Add("@is_released", InnovatorDataType.boolean_, "1");
                }
                else
                {
                    wherePart = columnNm + " <= " + queryDateParamName;
                    dbParams.Add(queryDateParamName, InnovatorDataType.date_, queryDateAsDt);
                }

                // Resulting shape: T.[generation]=(SELECT MAX([eff].[generation]) FROM T AS [eff]
                // WHERE T.[config_id]=[eff].[config_id] AND <test on eff> [AND <criteria on eff>])
                // AND <test on T>. For example, generations 1 and 2 released before the query date
                // and generation 3 after it give MAX 2, so only generation 2 is returned.
                conditionForReleaseedOrLatestProps = tableName + ".[generation]=" 
                    + "(SELECT MAX([eff].[generation]) FROM " + tableName + " AS [eff] WHERE " + tableName + ".[config_id]=[eff].[config_id] AND "
                    + wherePart.Replace("__table__", "eff");
                // The item criteria are copied into the subquery by replacing the table name with
                // eff in the text, so the maximum is taken only among generations that also meet
                // the criteria.
                if (!String.IsNullOrEmpty(itemCondition))
                    conditionForReleaseedOrLatestProps += " AND " + itemCondition.Replace(tableName, "eff");

                conditionForReleaseedOrLatestProps += ") AND " + wherePart.Replace("__table__", tableName);
            }

            return conditionForReleaseedOrLatestProps;
        }

        /// <summary>
        /// For each foreign-typed column, checks whether any selected column's property Id equals
        /// its Foreign_property. If none does, the property the cache returns for the foreign
        /// property's Source_id and Data_source is added with IsNotForReturn set, so it is read
        /// from the database but not returned or expanded. foreignProps stops the same source
        /// property from being added twice when several foreign properties share it.
        /// </summary>
        private void EnforceSelectOfSourcePropertyForEachForeignProperty(List<SelectedColumnInfo> allColumnsInfo)
        {
            var foreignProps = new List<PropertyInfo>(allColumnsInfo.Count);
            var extendedpropsToSelect = new List<SelectedColumnInfo>(allColumnsInfo.Count);
            for (var i = 0; i <= allColumnsInfo.Count - 1; i++)
            {
                PropertyInfo prop = allColumnsInfo[i].Prop;
                if (prop.Data_type == InnovatorDataType.foreign_)
                {
                    bool sourcePropsIsSelected = false;
                    foreach (var selectedColumnInfo in allColumnsInfo)
                    {
                        if (!String.Equals(prop.Foreign_property, selectedColumnInfo.Prop.Id, StringComparison.Ordinal)) 
                            continue;

                        sourcePropsIsSelected = true;
                        break;
                    }

                    if (!sourcePropsIsSelected)
                    {
                        PropertyInfo sourceProp = CCO.Cache.GetPropertyInfoByIdFromCache(prop.Source_id, prop.Data_source);
                        var columnInfo = new SelectedColumnInfo(sourceProp, SelectedColumnInfo.Flags.Value);
                        if (!foreignProps.Contains(sourceProp))
                        {
                            columnInfo.IsNotForReturn = true;
                            extendedpropsToSelect.Add(columnInfo);
                            foreignProps.Add(sourceProp);
                        }
                    }
                }
            }
            // Additions are collected and appended after the scan, because the inner foreach
            // enumerates allColumnsInfo and a List changed during enumeration throws
            // InvalidOperationException.
            allColumnsInfo.AddRange(extendedpropsToSelect);
        }

        /// <summary>
        /// When Query does not return any rows then innovator server generates a fault code and makes a message.
        /// </summary>
        /// <param name="dom"></param>
        /// <param name="itemTypeName"></param>
        /// <param name="criteriaNode"></param>
        private void SetNoItemsFoundFaultCode(XmlDocument dom, string itemTypeName, XmlNode criteriaNode)
        {
            string faultString = null;
            // UserMessage gets a fixed fault string, other types the localized
            // GetItem_NoItemsFound text. The detail wraps the criteria's OuterXml in CRLFs, e.g.
            // "No items of type 'X' found using the criteria: \r\n<Item .../>\r\n".
            if (Operators.CompareString(itemTypeName, "UserMessage", false) == 0)
                faultString = "Failed to get the items of type User Message";
            else
                faultString = this.CCO.ErrorLookup.Lookup("GetItem_NoItemsFound", itemTypeName);
            string detailMessage = string.Format(CultureInfo.InvariantCulture, "No items of type '{0}' found using the criteria: {1}{2}{1}"
                , itemTypeName, "\r\n", criteriaNode.OuterXml);
            XML.SetErrorMessage(dom, FaultCodes.GetItem_NoItemsFound, faultString, detailMessage);
        }
        #region Obsolete members needed for compatibility with old client

        /// <summary>
        /// These legacy interface members only forward; the overload that takes one document
        /// allocates the response itself.
        /// </summary>
        void IGetItemProxy.GetItemInternal(XmlDocument itemDom, XmlDocument passedResponseDom)
        {
            GetItemInternal(itemDom, passedResponseDom);
        }

        XmlDocument IGetItemProxy.GetItemInternal(XmlDocument itemDom)
        {
            return GetItemInternal(itemDom);
        }

        #endregion

        /// <summary>
        /// Runs a get request document: the first request Item is read, the latest-generation
        /// choice is made, and the permission-checked get runs at top level (curLevel -1) with the
        /// levels attribute as its depth. The relas_only and export attributes then change what is
        /// returned or also save it. The response always lands in passedResponseDom, because the
        /// helper's ref argument is never reassigned.
        /// </summary>
        internal void GetItemInternal(XmlDocument itemDom, XmlDocument passedResponseDom)
        {
            if (itemDom == null)
                throw new ArgumentNullException("itemDom");
            if (passedResponseDom == null)
                throw new ArgumentNullException("passedResponseDom");

			XmlDocument outDom = passedResponseDom;
            XmlElement item = CCO.XML.GetNotNullRequestItem(itemDom);

            // Only a request with no id attribute, no idlist and no id child asks for the latest
            // generation; e.g. <Item type='X'><name>A</name></Item> returns is_current rows, while
            // <Item type='X' id='...'/> returns that exact row.
            bool isMaxGenerationSpecified = false;
            var id      = item.GetAttribute("id");
            var idList  = item.GetAttribute("idlist");
            // levels defaults to 0. With curLevel -1 the query still runs, but relationship
            // requests are generated only when curLevel < levels - 1, that is for levels of at
            // least 1.
            int levels  = GetPagingAttribute(item, "levels", 0);
            var relnode = item.SelectSingleNode("./id");
            if (String.IsNullOrEmpty(id) && String.IsNullOrEmpty(idList) && relnode == null)
				isMaxGenerationSpecified = true;

			// Convenience method for export relationship
			if (Operators.CompareString(item.GetAttribute("relas_only"), "1", false) == 0) 
			{
				// With relas_only="1" the Result keeps only the relationship Items of the returned
				// items: the Result node is cloned, emptied, and refilled with copies of each
				// Item/Relationships/Item, so the parent items themselves are dropped. Nothing is
				// changed when the response has no Result.
				CallGetItemAndDoNotIgnorePermissions(ref item, isMaxGenerationSpecified, -1, levels, ref outDom);

				XmlElement retVal =  (XmlElement)outDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");

				if (retVal != null)
				{
					var retValClone = (XmlElement)retVal.CloneNode(true);
					retVal.RemoveAll();
					foreach (var relItem in retValClone.SelectNodes("Item/Relationships/Item").Cast<XmlElement>())
					{
						retVal.AppendChild(relItem.CloneNode(true));
					}
				}
				return;
			}
			
            string doExport = item.GetAttribute("export");
            if (String.IsNullOrEmpty(doExport))
            {
				CallGetItemAndDoNotIgnorePermissions(ref item, isMaxGenerationSpecified, -1, levels, ref outDom);
                return; //with no error.
            }
            
            var fileName = item.GetAttribute("file");
			CallGetItemAndDoNotIgnorePermissions(ref item, isMaxGenerationSpecified, -1, levels, ref outDom);
			if (fileName.Length > 0)
			{
				string dirPath = Utilities.ServerMapPath("../export");
				if (!Directory.Exists(dirPath))
					Directory.CreateDirectory(dirPath);
				string filePath = dirPath + "\\\\" + fileName + ".xml";
				// The resolved target must start with the export directory plus a trailing
				// separator, compared without regard to case; a name that resolves to another
				// place throws ArgumentException before anything is written.
				string basePath = Path.GetFullPath(dirPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
				if (!Path.GetFullPath(filePath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
					throw new ArgumentException("Invalid export file name: " + fileName);
				outDom.Save(filePath);
			}
        }

        /// <summary>
        /// Same flow as the overload above, writing into a new document that is then returned.
        /// </summary>
        internal XmlDocument GetItemInternal(XmlDocument itemDom)
        {
            XmlDocument passedResponseDom = CreateXMLDocument();
            GetItemInternal(itemDom, passedResponseDom);
            return passedResponseDom;
        }

        /// <summary>
        /// Builds a one-Item criteria (an id attribute for CriteriaType.Id, a name property for
        /// Name, no filter for any other value) and runs it permission-checked at top level with
        /// maxGeneration false and depth 0. The element is never attached to inDom:
        /// GetItem_Implementation imports a copy, and inDom only receives the response.
        /// </summary>
        internal XmlDocument GetItemByCriteria(string itemTypeName, CriteriaType criteriaType, string criteriaValue, string selectAttribute)
        {
            XmlDocument inDom = XML.CreateNewXMLDocument("<Empty />");
            XmlElement inItemElem = inDom.CreateElement("Item");
            inItemElem.SetAttribute("type", itemTypeName);

            switch (criteriaType)
            {
                case CriteriaType.Id:
                    inItemElem.SetAttribute("id", criteriaValue);
                    break;
                case CriteriaType.Name:
                    XML.SetItemProperty(inItemElem, "name", criteriaValue);
                    break;
            }
            if (!string.IsNullOrEmpty(selectAttribute))
                inItemElem.SetAttribute("select", selectAttribute);

            CallGetItemAndDoNotIgnorePermissions(ref inItemElem, false, -1, 0, ref inDom);
            return inDom;
        }

        internal XmlDocument GetItem(ItemTypeInfo itemType, IList<string> idlist, string selectAttr, string serverEvent, string language, string levels)
        {
            // Same as FillItem into a new document; a fault in the response therefore arrives as
            // InnovatorServerException rather than as a returned fault.
            XmlDocument resultDom = XML.CreateNewXMLDocument("<Empty />");
            this.FillItem(itemType, idlist, selectAttr, serverEvent, language, levels, null, resultDom);

            return resultDom;
        }

        /// <summary>
        /// Turns the typed arguments into Item attributes, setting only the non-empty ones so the
        /// request defaults still apply (related_expand, for example, stays on unless "0" is
        /// passed), then runs the full request path through GetItemInternal. Ids are comma-joined
        /// into idlist, e.g. ["A","B"] gives idlist="A,B". Any fault in outDom becomes
        /// InnovatorServerException, so callers get either items or an exception.
        /// </summary>
        internal void FillItem(ItemTypeInfo itemType, IList<string> idlist, string selectAttr, string serverEvent, string language, string levels, string doExpandRelated, XmlDocument outDom)
        {
            XmlDocument inDom = CreateXMLDocument();
            XmlElement inItemElem = XML.AppendNewNode(inDom, "Item");
            inItemElem.SetAttribute("type", itemType.Name);
            inItemElem.SetAttribute("idlist", string.Join(",", idlist));
            if (!string.IsNullOrEmpty(selectAttr))
                inItemElem.SetAttribute("select", selectAttr);
            if (!string.IsNullOrEmpty(serverEvent))
                inItemElem.SetAttribute("serverEvents", serverEvent);
            if (!string.IsNullOrEmpty(language))
                inItemElem.SetAttribute("language", language);
            if (!string.IsNullOrEmpty(levels))
                inItemElem.SetAttribute("levels", levels);
            if (!string.IsNullOrEmpty(doExpandRelated))
                inItemElem.SetAttribute("related_expand", doExpandRelated);
            GetItemInternal(inDom, outDom);

            if (XML.HasAnyFault(outDom))
                throw new InnovatorServerException(outDom);
        }

        void IGetItemProxy.FillItem(ItemTypeInfo itemType, IList<string> idlist, string selectAttr, string serverEvent, string language,
            string levels, string doExpandRelated, XmlDocument outDom)
        {
            FillItem(itemType, idlist, selectAttr, serverEvent, language, levels, doExpandRelated, outDom);
        }
        
        /// <summary>
        /// Calls GetItem without ignoring permissions.
        /// </summary>
        /// <param name="criteriaItem">The criteria item.</param>
        /// <param name="maxGeneration">if set to <c>true</c> [max generation].</param>
        /// <param name="curLevel">The cur level.</param>
        /// <param name="maxLevel">The max level.</param>
        /// <param name="outDom">The out dom.</param>
        private void CallGetItemAndDoNotIgnorePermissions(ref XmlElement criteriaItem, bool maxGeneration, int curLevel, int maxLevel, ref XmlDocument outDom)
        {
            // The ref parameters are never reassigned, so the caller's element and document stay
            // the same objects; only forceIgnorePermissions=false is fixed here.
            GetItem_Implementation(criteriaItem, maxGeneration, curLevel, maxLevel, false, outDom);
        }

        /// <summary>
        /// Takes the first related_id element anywhere in the request: its text is the id to fetch
        /// and its type attribute, when set, the item type. The fetch goes through
        /// CCO.GetItem.GetItemInternal, so generation, permission and levels handling follow the
        /// normal request rules.
        /// </summary>
        internal void GetRelatedItemInternal(XmlDocument itemDom, XmlDocument responseDom)
        {
            if (itemDom == null)
                throw new ArgumentNullException("itemDom");
            if (responseDom == null)
                throw new ArgumentNullException("responseDom");

            XmlDocument getItemDom = CreateXMLDocument();

            XmlElement relatedIdItem = (XmlElement)itemDom.SelectSingleNode("//related_id");
            string relatedType = relatedIdItem.GetAttribute("type");
            string relatedId = relatedIdItem.InnerText;

            // When related_id carries a type, that type is fetched directly; otherwise the related
            // item type of the relationship type named in the request is used.
            if (relatedType.Length > 0)
            {
                // Type and id are escaped for the single-quoted attributes before the criteria
                // text is parsed.
                getItemDom.LoadXml("<Item type='" + CCO.XML.EscapeXmlAttribute(relatedType) + "' action='get' id='" + CCO.XML.EscapeXmlAttribute(relatedId) + "'></Item>");
                CCO.GetItem.GetItemInternal(getItemDom, responseDom);
            }
            else
            {
                XmlElement inItem = CCO.XML.GetNotNullRequestItem(itemDom);

                // The request Item's type attribute names the relationship type; when it is empty,
                // typeId is read instead and the cache lookup switches to the id criteria.
                string relTypeIdOrName = inItem.GetAttribute("type");
                CriteriaForRelationshipType criteriaType = CriteriaForRelationshipType.Name;
                if (string.IsNullOrEmpty(relTypeIdOrName))
                {
                    relTypeIdOrName = inItem.GetAttribute("typeId");
                    criteriaType = CriteriaForRelationshipType.Id;
                }
                RelationshipTypeInfo relTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(criteriaType, relTypeIdOrName);
                // A relationship type with no related item type ends in a fault in the response
                // rather than an exception.
                if (Operators.CompareString(relTypeInfo.Related_itemtype_name, "", false) == 0)
                {
                    string errorDetail = CCO.ErrorLookup.Lookup("GetItem_NoItemsFound", relTypeIdOrName);
                    XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errorDetail);
                    return;
                }
                else
                    relTypeIdOrName = relTypeInfo.Related_itemtype_name;

                if (relTypeIdOrName.Length > 0)
                {
                    getItemDom.LoadXml("<Item type='" + relTypeIdOrName + "' action='get' id='" + CCO.XML.EscapeXmlAttribute(relatedId) + "'></Item>");
                    CCO.GetItem.GetItemInternal(getItemDom, responseDom);
                }
            }
        }

        /// <summary>
        /// Runs the criteria as given, permission-checked and with maxGeneration false, at the
        /// caller's depth; the relas_only and export handling of GetItemInternal does not apply
        /// here.
        /// </summary>
        internal void GetItemForExport(XmlElement criteriaItem, int curLevel, int maxLevel, XmlDocument outDom)
        {
            GetItem_Implementation(criteriaItem, false, curLevel, maxLevel, false, outDom);
        }

        /// <summary>
        /// One query reads the distinct ITEMTYPE values of the polymorphic table rows whose ID is
        /// in idlist, with the ids bound as parameters through ItemCriteria. The array has one
        /// entry per distinct concrete type, e.g. three ids of two concrete types give two entries,
        /// and it is empty when no row matches.
        /// </summary>
        private string[] GetDistinctItemTypeIdsForPolymorphic(ItemTypeInfo itemType, IList<string> idlist)
        {
            var criteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", idlist);

            string sql = "SELECT DISTINCT [ITEMTYPE] \r\nFROM   "
                            + InnDatabase.GetTableName(itemType) + "\r\nWHERE  " + criteria.SqlClause;

            var dbParams = new InnovatorDBCommandParameterCollection(criteria);
            IInnovatorDataSet itids = InnDatabase.ExecuteSelectCommand(sql, dbParams);

            var itemTypeIds = new string[itids.RowsNumber];
            for (int i = 0; i <= itids.RowsNumber - 1; i++)
            {
                // Rows are read in the order the database returns them; the loop bound is
                // RowsNumber, so each row is visited once before MoveNext.
                itemTypeIds[i] = Conversions.ToString(itids["itemtype", null]);
                itids.MoveNext();
            }

            return itemTypeIds;
        }

        /// <summary>
        /// Post-processes the response for list and filter-list properties: a value not found in
        /// the property's list is shown grey, italic, Arial 12 through the item's fed_css property,
        /// and a value that is found has those four style entries removed. System properties and
        /// fed_css itself are skipped, and a response carrying any fault is left as it is.
        /// </summary>
        void GetItem_Implementation_HandlePropertiesOfTypeList(ItemTypeInfo itemType, XmlDocument outdom)
        {
            if (XML.HasAnyFault(outdom))
                return;

            XmlNodeList itemNdList = outdom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");

            var props = itemType.GetProperties(CCO.Cache);
            for (var i = 0; i <= props.Count - 1; i++)
            {
                var prop = props[i];
                var propertyName = prop.Name;
                if (prop.Is_System || string.Equals(propertyName, "fed_css", StringComparison.Ordinal))
                    continue;

                switch (prop.Data_type)
                {
                    case InnovatorDataType.filter_list_:
                    case InnovatorDataType.list_:
                        // A list that the cache does not return for the data source id leaves the
                        // property unstyled instead of failing.
                        var listInfo = CCO.Cache.GetListFromCache(prop.Data_source, CriteriaType.Id);
                        if (listInfo == null)
                            break;

                        foreach (XmlElement itemNd in itemNdList)
                        {
                            var propVal = XML.GetNodeElement(itemNd, propertyName);
                            if (string.IsNullOrEmpty(propVal))
                                continue;

                            var fed_css = XML.GetNodeElement(itemNd, "fed_css");
                            // List values are compared with double quotes already escaped as
                            // &quot;.
                            var value = Strings.Replace(propVal, "\"", "&quot;", 1, -1);

                            ListInfo.value valInfo = null;
                            // The loop does not stop at a match; when several list entries share
                            // the value the last one is kept, and only whether any match exists
                            // matters below.
                            for (var j = 0; j <= listInfo.ValueArr.Length - 1; j++)
                            {
                                if (Operators.CompareString(listInfo.ValueArr[j].Value, value, false) == 0)
                                {
                                    valInfo = listInfo.ValueArr[j];
                                }
                            }

                            // SetPropertyStyleInternal returns the updated fed_css text, while
                            // RemovePropertyStyle updates it through its ref parameter; the two
                            // branches therefore assign differently.
                            if (valInfo == null)
                            {
                                fed_css = Utilities.SetPropertyStyleInternal(fed_css, propertyName, "color", "#b0b0b0");
                                fed_css = Utilities.SetPropertyStyleInternal(fed_css, propertyName, "font-family", "Arial");
                                fed_css = Utilities.SetPropertyStyleInternal(fed_css, propertyName, "font-size", "12");
                                fed_css = Utilities.SetPropertyStyleInternal(fed_css, propertyName, "font-style", "italic");
                            }
                            else
                            {
                                Utilities.RemovePropertyStyle(ref fed_css, propertyName, "color");
                                Utilities.RemovePropertyStyle(ref fed_css, propertyName, "font-family");
                                Utilities.RemovePropertyStyle(ref fed_css, propertyName, "font-size");
                                Utilities.RemovePropertyStyle(ref fed_css, propertyName, "font-style");
                            }

                            // Only non-blank fed_css text is written back to the item.
                            if (fed_css != null && fed_css.Trim().Length > 0)
                                XML.SetItemProperty(itemNd, "fed_css", fed_css);
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Attaches relationship Items to every returned item. If the criteria hold a Relationships
        /// Item that is neither excluded nor search_only, the criteria's own Relationships are
        /// used; otherwise, while curLevel &lt; maxLevel - 1, one request per relationship type
        /// from the config path (or every relationship type of the item type) is built. Each
        /// request runs once for all parent ids together, and its rows are handed to the parents by
        /// source_id.
        /// </summary>
        void GetItem_Implementation_ProcessRelationships(XmlNode item, XmlNode resultNode, bool doExpand, bool doExpandRelated, int curLevel,
            int maxLevel, IEnumerable<ConfigPathElement> relshipTypes2SelectArr)
        {
            XmlDocument tempDom = XML.CreateNewXMLDocument();
            XmlDocument tmpReplyDom = XML.CreateNewXMLDocument();


            XmlNode lastExpandableRelationshipsNode = item.SelectSingleNode("Relationships/Item[(not(@action) or (@action and @action != 'exclude')) and (not(@search_only) or (@search_only and @search_only != 'yes'))]");
            // Depth trace with curLevel -1: levels=2 passes -1 < 1 and builds requests with
            // levels=1; those pass -1 < 0 and build requests with levels=0, which fail -1 < -1. So
            // levels=2 returns relationships and their relationships, levels=1 one tier, levels=0
            // none. Explicit criteria Relationships are processed whatever levels says.
            bool expand2SelectRs = curLevel < maxLevel - 1 && lastExpandableRelationshipsNode == null;
            
			List<string> sourceIds = new List<string>();
			// Parent ids are collected only when some relationship request will run; with no
			// returned items the list stays empty and nothing is queried.
			if (expand2SelectRs || lastExpandableRelationshipsNode != null)
			{
				foreach (XmlElement itemNd in resultNode.SelectNodes("Item"))
					sourceIds.Add(itemNd.GetAttribute("id"));
			}

			//Добавляем RelationShips только в случае, если OnGetItem не возвращает Relationships
            //и вычитать связи потому что уровень бедет больше следующего
			if (expand2SelectRs 
				&& sourceIds.Count > 0)
			{
				// The generated criteria live in a Relationships element of tempDom that is never
				// attached; it only serves as the source of the per-type request Items below.
				var rItems = tempDom.CreateElement("Relationships");
				lastExpandableRelationshipsNode = rItems;
				foreach (var configPathElement in relshipTypes2SelectArr)
				{
					var rItem = XML.AppendNewNode(rItems, "Item");
					rItem.SetAttribute("type", configPathElement.Name);

					bool expandIsSetted = false;
					// Select composition example: Subselect "qty" with sub-path select "cost"
					// gives select="qty|cost" and config_path=".|RelB", so the nested request
					// reads its own columns from the "." segment and passes "cost" on to RelB.
					if (!string.IsNullOrEmpty(configPathElement.Subselect) && !string.IsNullOrEmpty(configPathElement.SubSelectStr4SubConfigPath))
					{
						expandIsSetted = true;
						rItem.SetAttribute("select", configPathElement.Subselect + "|" + configPathElement.SubSelectStr4SubConfigPath);
					}
					else if (!string.IsNullOrEmpty(configPathElement.Subselect))
						rItem.SetAttribute("select", configPathElement.Subselect);
					else if (!string.IsNullOrEmpty(configPathElement.SubSelectStr4SubConfigPath))
						rItem.SetAttribute("select", configPathElement.SubSelectStr4SubConfigPath);

					if (!String.IsNullOrEmpty(configPathElement.SubConfigPath))
					{
						if (expandIsSetted)
							rItem.SetAttribute("config_path", ".|" + configPathElement.SubConfigPath);
						else
							rItem.SetAttribute("config_path", configPathElement.SubConfigPath);
					}
					// expand and related_expand are passed on unchanged, while levels is lowered
					// by one so the recursion ends.
					rItem.SetAttribute("expand", Conversions.ToString(!doExpand ? "0" : "1"));
					rItem.SetAttribute("related_expand", Conversions.ToString(!doExpandRelated ? "0" : "1"));
					rItem.SetAttribute("levels", (maxLevel - 1).ToString(CultureInfo.InvariantCulture));
				}
			}
			else
				lastExpandableRelationshipsNode = item.SelectSingleNode("Relationships");

            if (lastExpandableRelationshipsNode != null && sourceIds.Count > 0)
            {
                // Each non-excluded relationship criteria runs as its own request. A source_id
                // child listing every parent id (condition "in" when there are several, e.g.
                // "id1,id2") is appended to the criteria node itself, so the caller's criteria
                // element is changed.
                foreach (var nd in lastExpandableRelationshipsNode.SelectNodes("Item[not(@action) or (@action and @action != 'exclude')]").Cast<XmlElement>())
                {
					tempDom.LoadXml("<Empty />");
					var relSrcNd = XML.AppendNewNode(nd, "source_id");
					relSrcNd.InnerText = string.Join(",", sourceIds);
                    if (sourceIds.Count > 1)
                    {
                        relSrcNd.SetAttribute("condition", "in");
                    }
                    string select = nd.GetAttribute("select");
                    // source_id is added to an explicit select list because the distribution step
                    // below reads it from every returned row; an empty select or "*" already
                    // returns all columns.
                    if (!String.IsNullOrEmpty(select) && !String.Equals(select, "*", StringComparison.OrdinalIgnoreCase))
                    {
                        nd.SetAttribute("select", select + ",source_id");
                    }
                    // The relationship criteria are copied into tmpReplyDom and run through
                    // GetItemInternal, so the relationship Item's own levels, relas_only and
                    // export attributes apply to it as to a top-level request.
                    XML.CopyXmlDocument(tmpReplyDom, nd);  //tempDom has to be new each iteration
					GetItemInternal(tmpReplyDom, tempDom);

                    // A non-zero fault stops the whole get with an exception instead of attaching
                    // partial results.
                    if (XML.HasNonZeroFault(tempDom))
						throw new InnovatorServerException(tempDom);

					XmlNodeList tmpReplyDomItems = tempDom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");

                    // Maps each source_id to the positions of its rows, e.g. rows with source ids
                    // [A,B,A] give A -> [0,2] and B -> [1], so each parent needs a single lookup.
                    var rcrdNmdByTmpReplyDomItemIds = new Dictionary<string, List<int>>(tmpReplyDomItems.Count);
                    //Create the Dictionary. Dictionary allows finding neccessary record enough 
                    //faster than iterate record each time in the loop for all records of parent item node(s)
                    for (var tmp = 0; tmp <= tmpReplyDomItems.Count - 1; tmp++)
                    {
                        string resultRelationshipsRefId = XML.GetNodeElement(tmpReplyDomItems[tmp], "source_id");
                        List<int> refIds;
                        if (!rcrdNmdByTmpReplyDomItemIds.TryGetValue(resultRelationshipsRefId, out refIds))
                        {
                            refIds = new List<int>(10);
                            rcrdNmdByTmpReplyDomItemIds[resultRelationshipsRefId] = refIds;
                        }

                        refIds.Add(tmp);
                    }

                    // A parent with no matching rows gets no Relationships element; the others get
                    // one, created only when missing, filled with imported copies in result order.
                    foreach (var itemNd in resultNode.SelectNodes("Item").Cast<XmlElement>())
                    {
                        var srcIdValue = itemNd.GetAttribute("id");

                        List<int> recordNums;
                        if (!rcrdNmdByTmpReplyDomItemIds.TryGetValue(srcIdValue, out recordNums))
                            continue;

                        lastExpandableRelationshipsNode = XML.AppendNewElementIfNotExist(itemNd, "Relationships");
                        for (var j = 0; j <= recordNums.Count - 1; j++)
                        {
                            var relationship = tmpReplyDomItems[recordNums[j]];
                            lastExpandableRelationshipsNode.AppendChild(lastExpandableRelationshipsNode.OwnerDocument.ImportNode(relationship, true));
                        }
                    }
                }
            }
        }

		/// <summary>
		/// Streams the data set into the response: MakeBordersImplementation, told whether any
		/// translation column is selected, returns the parent node, and each row read by
		/// InnovatorDataSetReader is serialized as an Item through one XmlWriter appended to that
		/// parent. The writer is disposed before the parent is returned, which commits the written
		/// nodes to the document.
		/// </summary>
		private XmlElement GetItem_Implementation_CreateXmlDom(ItemTypeInfo itemType, IInnovatorDataSet rs
			, List<SelectedColumnInfo> allColumnsInfo, bool doExpand, bool selectIsEmpty, XmlDocument outDom)
		{
			bool hasTranslations = false;
			foreach (SelectedColumnInfo columnInfo in allColumnsInfo)
			{
				if (columnInfo.Prop.Is_translation)
				{
					hasTranslations = true;
					break;
				}
			}

			var itemDomParent = XML.MakeBordersImplementation(outDom, hasTranslations);

			// expand="1" and an empty select become reader options, so the reader, not this
			// method, decides how those cases shape each Item.
			var dataSetReaderOptions = DataSetReaderOptions.None;
			if (doExpand)
				dataSetReaderOptions |= DataSetReaderOptions.DoExpand;
			if (selectIsEmpty)
				dataSetReaderOptions |= DataSetReaderOptions.SelectIsEmpty;

			InnovatorDataSetReader columnReader = new InnovatorDataSetReader(CCO, itemType, allColumnsInfo, dataSetReaderOptions);
			using (var xmlWriter = itemDomParent.CreateNavigator().AppendChild())
			{
				while (!rs.Eof)
				{
					ItemObject record = null;
					record = columnReader.ReadRow((InnovatorDataSet)rs);

					// For types that are part of a polymorphic type, each record carries an
					// itemtype property set to this item type's id; the property is defined first
					// when the selected columns did not include it.
					if (itemType.Is_used_in_polymorphic)
					{
						if (record.PropertyNames.All(x => x != "itemtype"))
						{
							var itemtypeProp = new PropertyDefinition<string>("itemtype", false);
							record.DefineProperty(itemtypeProp);
						}
						record.Property("itemtype").SetValue(itemType.Id);
					}

					Serialization.WriteToXmlWriter(xmlWriter, record); 
					rs.MoveNext();
				}
			}

			return itemDomParent;
		}

        /// <summary>
        /// Decides which properties become columns. With an explicit select, only named properties
        /// (and their requested translations) are taken, keeping each entry's parenthesized
        /// sub-select; without one, all properties are taken except those removed by stdProps="0"
        /// and the language rules. id is always included and md5_ columns never are. Hidden source
        /// columns for foreign properties are appended last.
        /// </summary>
        internal List<SelectedColumnInfo> GetColumnsToSelect(ItemTypeInfo itemType, IList<SubSelect> props2Select,
            ICollection<string> languages2Select, bool excludeStdProps)
        {
            var columnsInfo = new List<SelectedColumnInfo>();

            SelectedColumnInfo columnInfo = null;

            PropertiesList props = itemType.GetProperties(CCO.Cache);
            for (var i = 0; i <= props.Count - 1; i++)
            {
                PropertyInfo oldProp = props[i];
                // Matching uses both the property as listed (oldProp, whose name the select refers
                // to) and the property GetRealPropertyInfo resolves (prop, whose type and
                // translation flags decide); the column itself is created from oldProp.
                PropertyInfo prop = oldProp.GetRealPropertyInfo(CCO.Cache);
                string subSelectList = "";

                // build/check the props to select from DB
                bool allowThisProp = false;
                if (props2Select.Count > 0)
                {
                    // FOR EACH props2Select.Count
                    allowThisProp = false;
                    for (var j = 0; j <= props2Select.Count - 1; j++)
                    {
                        SubSelect curSubSel = props2Select[j];
                        // A select entry matches by the property's own name, or, for a translation
                        // column, by its multilingual base name when that column's language was
                        // requested; the first accepted match supplies the sub-select.
                        if (String.Equals(curSubSel.Name, oldProp.Name, StringComparison.Ordinal)
                            || (prop.Is_translation && String.Equals(curSubSel.Name, oldProp.Ml_prop_name, StringComparison.Ordinal)
                                && languages2Select.Contains(prop.Lang_id)))
                        {
                            // A name match is accepted when languages were requested, when the
                            // column is not a translation, or when its name differs from its base
                            // name; with no language attribute, a translation column whose name
                            // equals its base name is not taken from that entry.
                            if (languages2Select.Count > 0
                                || !prop.Is_translation
                                || !String.Equals(oldProp.Name, prop.Ml_prop_name, StringComparison.Ordinal))
                            {
                                allowThisProp = true;
                                subSelectList = curSubSel.Subselect;
                                break;
                            }
                        }
                    }
                }
                else
                {
                    // Without a select list every property starts as allowed, and the rules below
                    // only remove columns.
                    allowThisProp = true;
                    if (excludeStdProps)
                        allowThisProp = ((!prop.Is_System || prop.Data_type != InnovatorDataType.item_));
                    // Translation columns are kept only for requested languages, so with no
                    // language attribute no translation column is selected.
                    if (prop.Is_translation && !languages2Select.Contains(prop.Lang_id))
                        allowThisProp = false;
                    // Once any language is requested, the untranslated ml_string_ base columns are
                    // dropped in favour of the translation columns.
                    if (languages2Select.Count > 0 && prop.Data_type == InnovatorDataType.ml_string_)
                        allowThisProp = false; // not translated
                } // if props2Select.Count > 0

                // id is forced in whatever the select says, since later steps match parents,
                // relationships and expansions by it.
                if (String.Equals(prop.Name, "id", StringComparison.Ordinal))
                    allowThisProp = true; //всегда
                // md5_ properties are never selected, even when named in select.
                if (prop.Data_type != InnovatorDataType.md5_ && allowThisProp)
                {
                    // add info about prop
                    columnInfo = new SelectedColumnInfo(oldProp, SelectedColumnInfo.Flags.Value); 
                    columnInfo.SubSelectList = subSelectList;
                    columnsInfo.Add(columnInfo);
                }
            }

            // Runs after the loop so it can see every column chosen above.
            EnforceSelectOfSourcePropertyForEachForeignProperty(columnsInfo);

            return columnsInfo;
        }

        /// <summary>
        /// A missing or empty attribute gives defaultValue; a number too large for Int32, e.g.
        /// "99999999999", gives Int32.MaxValue instead of failing.
        /// </summary>
        private static int GetPagingAttribute(XmlElement item, string attributeName, int defaultValue)
        {
            string attributeValue = item.GetAttribute(attributeName);
            int val = defaultValue;
            if (!string.IsNullOrEmpty(attributeValue))
            {
                try
                {
                    val = Conversions.ToInteger(attributeValue);
                }
                catch (OverflowException)
                {
                    val = Int32.MaxValue;
                }
            }
            return val;
        }

        /// <summary>
        /// Lists the relationship types to fetch when the criteria hold none. Without config_path,
        /// every relationship type of the item type is listed with empty selects. With config_path,
        /// each "|" segment is split at its first "/" into a relationship type name and a sub-path.
        /// Trace: config_path ".|RelA/RelB" with select "name|qty/cost" skips "." and gives RelA
        /// with select "qty", sub-path "RelB" and sub-select "cost".
        /// </summary>
        private IEnumerable<ConfigPathElement> GetRelhsipPropsToSelect(string itemTypeId, string selectAttributeValue, string configPathAttributeValue)
        {
            if (String.Equals(selectAttributeValue, "*", StringComparison.Ordinal))
                selectAttributeValue = "";

            var relshipTypes2SelectArr = new List<ConfigPathElement>();

            if (String.IsNullOrEmpty(configPathAttributeValue))
            {
                // Every relationship type the cache lists for the item type is used, each
                // identified by the name of its relationship item type.
                RelTypesList relshipsTypes = CCO.Cache.GetRelTypesListFromCache(itemTypeId, false);

                for (var i = 0; i <= relshipsTypes.Count - 1; i++)
                {
                    ItemTypeInfo itinf = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relshipsTypes[i].Relationship_id);
                    relshipTypes2SelectArr.Add(new ConfigPathElement(itinf.Name, "", "", ""));
                }
            }
            else
            {
                // Segments are split with "|" and, inside a segment, only at the first "/", so
                // "A/B/C" gives name "A" and sub-path "B/C".
                var configPath = Strings.Split(configPathAttributeValue, "|");
                var selectAttr = Strings.Split(selectAttributeValue, "|");
                for (var i = 0; i <= configPath.Length - 1; i++)
                {
                    var configPathElements = Strings.Split(configPath[i], "/", 2);
                    var name = configPathElements[0].Trim();
                    var subSelect = "";
                    var subConfigPath = "";
                    var subSelectStr4SubConfigPath = "";
                    if (configPathElements.Length > 1)
                        subConfigPath = configPathElements[1].Trim();

                    ItemTypeInfo itinf = null;
                    if (!String.Equals(name, ".", StringComparison.Ordinal))
                        itinf = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, name);

                    // was select by path
                    if (configPath.Length == selectAttr.Length && configPath.Length > 1)
                    {
                        var selAttrElements = Strings.Split(selectAttr[i], "/", 2);
                        subSelect = selAttrElements[0];
                        if (selAttrElements.Length > 1)
                            subSelectStr4SubConfigPath = selAttrElements[1].Trim();

                        if (Operators.CompareString(name, ".", false) == 0)
                            itinf = null;
                    }
                    if (itinf != null)
                    {
						RelationshipTypeInfo relTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Id, itinf.Id);
						// A relationship type is kept when its source is this item type (ids
						// compared without regard to case) or when it has no source; a segment
						// naming any other relationship type is dropped silently.
						if (String.Equals(relTypeInfo.Source_id, itemTypeId, StringComparison.OrdinalIgnoreCase) //relationship for correct type
							|| String.IsNullOrEmpty(relTypeInfo.Source_id)) //relship without strict source
						relshipTypes2SelectArr.Add(new ConfigPathElement(name, subSelect, subConfigPath, subSelectStr4SubConfigPath));
                    }
                }
            }
            return relshipTypes2SelectArr;
        }

        /// <summary>
        /// Turns the language attribute into language ids. "*" selects every language in the
        /// system; otherwise the value is split on commas and each system language whose code
        /// equals one of the parts is added. Codes are not trimmed, so "de, fr" matches "de" but
        /// not " fr". An empty attribute gives an empty list, which GetColumnsToSelect reads as no
        /// translations.
        /// </summary>
        private List<string> GetLanguagesToSelect(string languageAttributeValue)
        {
            var languages2Select = new List<string>();
            if (!string.IsNullOrEmpty(languageAttributeValue))
            {
                var bAllLang = false;
                if (string.Equals(languageAttributeValue, "*", StringComparison.Ordinal))
                    bAllLang = true;

                var langCodes2Select = Strings.Split(languageAttributeValue, ",");

                var canAddLangCode = false;

                LanguagesList langsInSys = CCO.Cache.GetLanguagesListFromCache();
                foreach (var lang in langsInSys)
                {
                    canAddLangCode = bAllLang;
                    if (!canAddLangCode)
                    {
                        for (var j = 0; j <= langCodes2Select.Length - 1; j++)
                            if (Operators.CompareString(lang.Code, langCodes2Select[j], false) == 0)
                            {
                                canAddLangCode = true;
                                break;
                            }
                    }
                    if (canAddLangCode)
                        languages2Select.Add(lang.Id);
                }
            }
            return languages2Select;
        }

        /// <summary>
        /// Parses the select attribute into SubSelect entries (property name plus parenthesized
        /// sub-select). "*" and an empty value give an empty list, which GetColumnsToSelect reads
        /// as all columns. A "#" in the value throws ArgumentException, because "#" temporarily
        /// stands for commas nested in parentheses.
        /// </summary>
        internal static IList<SubSelect> GetPropsToSelect(string itemTypeName, string selectAttributeValue, string configPathAttributeValue)
        {
            bool emptySelectValue = string.IsNullOrEmpty(selectAttributeValue);

            if (!emptySelectValue && String.Equals(selectAttributeValue, "*", StringComparison.Ordinal))
                selectAttributeValue = "";

            // When config_path and select have the same number of "|" segments, the select segment
            // at the "." path position is the one for this item, e.g. config_path "RelA|." with
            // select "a|name" uses "name".
            if (!String.IsNullOrEmpty(configPathAttributeValue))
            {
                string[] configPath = configPathAttributeValue.Split('|');
                string[] selAttr = selectAttributeValue.Split('|');
                if (configPath.Length == selAttr.Length)
                {
                    for (var i = 0; i <= configPath.Length - 1; i++)
                    {
                        if (String.Equals(configPath[i].Trim(), ".", StringComparison.Ordinal))
                            selectAttributeValue = selAttr[i];
                    }
                }
            }

            // For the Property item type, a select naming data_source without data_type also gets
            // data_type appended.
            if (String.Equals(itemTypeName, "Property", StringComparison.Ordinal) && !emptySelectValue &&
                selectAttributeValue.IndexOf("data_source", StringComparison.Ordinal) > -1 && selectAttributeValue.IndexOf("data_type", StringComparison.Ordinal) == -1)
                selectAttributeValue = selectAttributeValue + ",data_type";

            IList<SubSelect> props2Select = new List<SubSelect>();

            //build and check the properties to select
            if (!string.IsNullOrEmpty(selectAttributeValue))
            {
                //pre-select substitution: toComma=#, toUnColumn= ,
                if (selectAttributeValue.IndexOf("#", StringComparison.Ordinal) > -1)
                    throw new ArgumentException("# symbol is not allowed in select attribute.");

                // props2SelectArr1 receives the parsed entries; props2Select is replaced by it
                // only when at least one entry was found.
                var props2SelectArr1 = new List<SubSelect>();
                var pcntThls = 0;
                var tmpBldr = new StringBuilder();
                // One pass removes every space and turns commas inside parentheses into "#", so a
                // later split on "," sees only top-level commas. Trace: "name,
                // owned_by_id(keyed_name, id)" becomes "name,owned_by_id(keyed_name#id)".
                for (var j = 0; j <= selectAttributeValue.Length - 1; j++)
                {
                    string curCh = Conversions.ToString(selectAttributeValue[j]);
                    if (String.Equals(curCh, "(", StringComparison.Ordinal))
                        pcntThls = pcntThls + 1;
                    else if (String.Equals(curCh, ")", StringComparison.Ordinal))
                        pcntThls = pcntThls - 1;
                    if (String.Equals(curCh, ",", StringComparison.Ordinal) && pcntThls > 0)
                        curCh = "#";
                    if (!String.Equals(curCh, " ", StringComparison.Ordinal))
                        tmpBldr.Append(curCh);
                }
                // Continuing the trace, the split gives ["name", "owned_by_id(keyed_name#id)"].
                var props2SelectArr = tmpBldr.ToString().Split(',');

                for (var j = 0; j <= props2SelectArr.Length - 1; j++)
                {
                    // Splitting at the first "(" separates the property name from its sub-select,
                    // e.g. "owned_by_id" and "keyed_name#id)".
                    string[] hvElemts = props2SelectArr[j].Split(new[] { '(' }, 2);
                    string propName = hvElemts[0];
                    string clmnNm = "";
                    if (hvElemts.Length > 1)
                    {
                        clmnNm = hvElemts[1];
                        // The last character, the closing ")", is dropped and "#" turns back into
                        // ",", giving sub-select "keyed_name,id".
                        clmnNm = clmnNm.Substring(0, (clmnNm.Length - 1));
                        clmnNm = clmnNm.Replace("#", ",");
                    }
                    props2SelectArr1.Add(new SubSelect(propName, clmnNm));
                }

                if (props2SelectArr1.Count > 0)
                    props2Select = props2SelectArr1;
            }
            return props2Select;
        }

        /// <summary>
        /// Replaces the text value of item-typed columns with the referenced Item. For each
        /// eligible column, all distinct values across the returned items are fetched in one
        /// permission-checked request (one per concrete type for a polymorphic data source), and
        /// each property element's id text is then replaced by the imported Item with that id.
        /// </summary>
        private void GetItem_Implementation_GetRelateItemIfRequired(XmlNode resultNode, XmlNode item, IEnumerable<SelectedColumnInfo> allColumnsInfo, bool doExpand
            , bool doExpandRelated, int curLevel, int maxLevel)
        {
			foreach (var columnInfo in allColumnsInfo)
			{
				// don't expand if NotForReturn
                if (columnInfo.IsNotForReturn || columnInfo.Flag != SelectedColumnInfo.Flags.Value
                    || columnInfo.Prop.Data_type != InnovatorDataType.item_ || String.IsNullOrEmpty(columnInfo.Prop.Data_source))
                    continue;

                // Despite its name, this flag enables expansion: it is true when expand="1", when
                // select gave the property a sub-select, or when the criteria nest an action='get'
                // Item under the property. related_id is expanded even without it.
                bool dontDoDeepExpand = doExpand || !String.IsNullOrEmpty(columnInfo.SubSelectList) 
                    || item.SelectSingleNode(columnInfo.Prop.Name + "/Item[@action = 'get']") != null;

                if (!(String.Equals(columnInfo.Prop.Name, "related_id", StringComparison.Ordinal) || dontDoDeepExpand))
                    continue;

                // related_expand="0" switches expansion off, and so does a current level beyond
                // maxLevel.
                if (!doExpandRelated || curLevel > maxLevel)
                    continue;

                //find all source_ids in resultNode
                var sourceIds = new List<string>();
                string firstNodeSourceId = null;
                // Values are collected once each and empty ones skipped; with expand="1" an item
                // that points to itself is not fetched again. Example: values A, B, A give the
                // list [A, B].
                foreach (XmlElement itemNd in resultNode.SelectNodes("Item"))
                {
                    firstNodeSourceId = columnInfo.Prop.GetValue(itemNd);
                    if (string.IsNullOrEmpty(firstNodeSourceId))
                        continue;
                    if (sourceIds.IndexOf(firstNodeSourceId) >= 0)
                        continue;
                    if (doExpand && String.Equals(itemNd.GetAttribute("id"), firstNodeSourceId, StringComparison.Ordinal))
                        continue;
                    sourceIds.Add(firstNodeSourceId);
                }
                if (sourceIds.Count == 0)
                    continue;

                //get the AML of all related_ids of all source_ids in resultNode
                var relatedIdsDoc = XML.CreateNewXMLDocument("<Empty />");
                // A nested Item under the property in the criteria is copied and used as the
                // request, so its select, criteria and Relationships apply to the fetched items;
                // without one a bare Item is made.
                var relIdNdToExpand = (XmlElement)item.SelectSingleNode(columnInfo.Prop.Name + "/Item");
                if (relIdNdToExpand == null)
                    relIdNdToExpand = relatedIdsDoc.CreateElement("Item");
                else
                    relIdNdToExpand = (XmlElement)relIdNdToExpand.CloneNode(true);

                // The request type is the property's data source item type; a polymorphic type may
                // be retargeted below.
                var propItemType = columnInfo.Prop.GetDataSourceItemType(CCO.Cache);
                relIdNdToExpand.SetAttribute("type", propItemType.Name);
                XmlElement idNd = XML.AppendNewNode(relIdNdToExpand, "id");
                idNd.InnerText = string.Join(",", sourceIds);
                // Continuing the example, [A, B] become <id condition="in">A,B</id>; a single
                // value uses the default equality.
                if (sourceIds.Count > 1)
                    idNd.SetAttribute("condition", "in");
                // select clause for expanding related_id
                if (string.IsNullOrEmpty(relIdNdToExpand.GetAttribute("select")) && !string.IsNullOrEmpty(columnInfo.SubSelectList))
                    relIdNdToExpand.SetAttribute("select", columnInfo.SubSelectList);
                // special code to properly expand related_id with polymorphic relationship type
                var mustDoDeepExpand = true;
                ItemTypeInfo polyChildItemTypeInfo = null;
                var relIdsElem = relatedIdsDoc.CreateElement("Item");
                // For a polymorphic data source the concrete types are read first. Several types
                // are queried one by one with the type changed each time, collecting the result
                // Items into relIdsElem; the request below is then skipped. A single type only
                // retargets the request. No matching rows ends this column.
                if (propItemType.Implementation_type == ImplementationType.Polymorphic)
                {
                    var itemTypeIds = GetDistinctItemTypeIdsForPolymorphic(propItemType, sourceIds);
                    if (itemTypeIds.Length == 0)
                        continue;

                    if (itemTypeIds.Count() > 1)
                    {
                        for (int k = 0; k <= itemTypeIds.Length - 1; k++)
                        {
                            polyChildItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, itemTypeIds[k]);
                            relIdNdToExpand.SetAttribute("type", polyChildItemTypeInfo.Name);
                            CallGetItemAndDoNotIgnorePermissions(ref relIdNdToExpand, false, curLevel, maxLevel, ref relatedIdsDoc);

                            mustDoDeepExpand = false;
                            var childRelIdResult = relatedIdsDoc.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
                            foreach (XmlNode thisNode in childRelIdResult.Cast<XmlNode>().ToList())
                                relIdsElem.AppendChild(thisNode);
                        }
                    }
                    else
                    {
                        // GetDistinctItemTypeIdsForPolymorphic returns an empty array when no id
                        // exists; that case is skipped above, so [0] is present here.
                        polyChildItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, itemTypeIds[0]);
                        relIdNdToExpand.SetAttribute("type", polyChildItemTypeInfo.Name);
                    }
                }
                // The single request runs at the caller's curLevel and maxLevel, so the depth
                // limits also apply to what the fetched items expand.
                if (mustDoDeepExpand)
                {
					CallGetItemAndDoNotIgnorePermissions(ref relIdNdToExpand, false, curLevel, maxLevel, ref relatedIdsDoc);
				}

                // A non-zero fault from the fetch stops the whole get with an exception.
                if (XML.HasNonZeroFault(relatedIdsDoc))
					throw new InnovatorServerException(relatedIdsDoc);

                XmlNodeList childRelIdResult2;
                if (mustDoDeepExpand)
                    childRelIdResult2 = relatedIdsDoc.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
                else
                    childRelIdResult2 = relIdsElem.SelectNodes("/Item");
                if (childRelIdResult2.Count <= 0)
                    continue;

                //prepare the dictionary with needed elements for join
                var relIdNmdRsltNdIds = new Dictionary<string, int>(childRelIdResult2.Count);
                for (var j = 0; j <= childRelIdResult2.Count - 1; j++)
                    relIdNmdRsltNdIds[((XmlElement)(childRelIdResult2[j])).GetAttribute("id")] = j;

                //insert the control row data into relationship table in each relationship row
                var propsArr = resultNode.SelectNodes("Item/" + columnInfo.Prop.Name);
                for (var i = 0; i <= propsArr.Count - 1; i++)
                {
                    var rltdIdNd = propsArr[i];
                    string rltdId = rltdIdNd.InnerText;
                    if (string.IsNullOrEmpty(rltdId)) continue;
                    var childCndIdsExist = 0;
                    if (!relIdNmdRsltNdIds.TryGetValue(rltdId, out childCndIdsExist)) continue;

                    rltdIdNd.InnerText = "";
                    rltdIdNd.AppendChild(rltdIdNd.OwnerDocument.ImportNode(childRelIdResult2.Item(childCndIdsExist), true));
                }
            }
		}

        /// <summary>
        /// Handles a get on a polymorphic type that names one id: the concrete type is read from
        /// the polymorphic table, the criteria are retargeted to it and run again through
        /// CCO.GetItem, and an itemtype element holding the returned item's typeId attribute is
        /// added to the first result Item. Returns true when the request was handled here,
        /// including the not-found case, and false to let the caller query the polymorphic table
        /// itself.
        /// </summary>
        private bool GetPolymorphicItems(ItemTypeInfo itemType, IInnovatorDatabase innovatorDatabase, XmlDocument inDom, string id, int curLevel, XmlDocument responseDom)
        {
            if (itemType.Implementation_type != ImplementationType.Polymorphic)
                return false;

            XmlElement item = CCO.XML.GetNotNullRequestItem(inDom);
            var dom_id = id;
            if (String.IsNullOrEmpty(dom_id))
            {
                // Without an id attribute, a non-empty id child with no condition or condition
                // "eq" also counts; "in" lists and other conditions go the normal way.
                XmlNode relnode = item.SelectSingleNode("id[string(.)!='' and (not(@condition) or @condition='eq')]");
                if (relnode != null)
                    dom_id = relnode.InnerText;
            }
            if (!String.IsNullOrEmpty(dom_id))
            {

                string sql = "SELECT itemtype FROM " + innovatorDatabase.GetTableName(itemType) + " WHERE id = @id";

                var dbParams = new InnovatorDBCommandParameterCollection();
                dbParams.Add("@id", InnovatorDataType.item_, dom_id);
                IInnovatorDataSet rs = innovatorDatabase.ExecuteSelectCommand(sql, dbParams);

                // An unknown id ends here; only the top level (curLevel -1) receives the no-items
                // fault, and deeper calls get an untouched response.
                if (rs.Eof)
                {
                    if(curLevel == -1)
                        SetNoItemsFoundFaultCode(responseDom, itemType.Name, item);
                    return true;
                }

                // The concrete item type is found in the cache by the stored itemtype id and its
                // name is written into the criteria document that is passed on.
                ItemTypeInfo childItem = this.CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, Conversions.ToString(rs["itemtype", null]));
                item.SetAttribute("type", childItem.Name);

				// The retargeted criteria re-enter GetItemInternal, so the depth, relas_only and
				// export attributes are read again from the criteria.
				CCO.GetItem.GetItemInternal(inDom, responseDom);
                if (!XML.HasAnyFault(responseDom))
                {
                    XmlElement resultDomItem = (XmlElement)responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
                    // Only the first Result/Item gets the itemtype element, which matches the
                    // single-id request.
                    if (resultDomItem != null)
                        resultDomItem.AppendChild(responseDom.CreateElement("itemtype")).InnerText = resultDomItem.GetAttribute("typeId");
                }
                return true;
            }
            return false;
        }

		/// <summary>
		/// Central dispatcher. Past the depth limit it empties outDom and returns. Otherwise the
		/// criteria are imported into a private document so later changes do not reach the caller's
		/// element, polymorphic single-id requests are redirected, and the item type's OnGet server
		/// event may handle the request itself; it receives GetItem_DefaultImplementation as a
		/// delegate and can still call it.
		/// </summary>
		private void GetItem_Implementation(XmlElement criteriaItem, bool maxGeneration, int curLevel, int maxLevel, bool forceIgnorePermissions, XmlDocument outDom)
		{
			// Example: GetItemTypeForClient_Implementation calls with curLevel 0 and maxLevel 3
			// and runs; a call with curLevel 0 and maxLevel 0 returns an empty outDom, while the
			// top-level value -1 runs even with maxLevel 0.
			if (curLevel >= maxLevel)
			{
				outDom.RemoveAll();
				return;
			}

			XmlDocument inDom = CreateXMLDocument();
			// item belongs to inDom, so server event handlers given inDom see and can change the
			// same element that the default implementation reads.
			XmlElement item = (XmlElement)inDom.AppendChild(inDom.ImportNode(criteriaItem, true));


			XmlDocument passedResponseDom = CreateXMLDocument();
			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(item);

			// item that contains criteria
			passedResponseDom.AppendChild(passedResponseDom.ImportNode(CCO.XML.GetNotNullRequestItem(inDom), true));
			// The id is read from a second copy of the criteria (passedResponseDom), which
			// GetPolymorphicItems retargets and reruns without touching inDom.
			var criteria = CCO.XML.GetNotNullRequestItem(passedResponseDom);

            InnovatorDatabase innovatorDatabase = InnDatabase;
            var dbParams = new InnovatorDBCommandParameterCollection();

            string id = criteria.GetAttribute("id");
            if (GetPolymorphicItems(itemType, innovatorDatabase, passedResponseDom, id, curLevel, outDom))
                return;
            
			// The event arguments carry every input of the default implementation, including a
			// fresh parameter collection and the delegate, so a handler can run the standard get
			// with its own changes.
			OnGetEventArgs args = new OnGetEventArgs(item, inDom, itemType, maxGeneration, forceIgnorePermissions, innovatorDatabase, dbParams, curLevel, maxLevel, GetItem_DefaultImplementation);
			// A true result means the event produced the response; the default implementation is
			// then skipped entirely.
			if (itemType.OnGet(this.CCO.ServerEvents, inDom, outDom, EventSpecificData.OnGet, args))
			{
				return;
			}

			GetItem_DefaultImplementation(item, inDom, outDom, itemType, maxGeneration, forceIgnorePermissions, innovatorDatabase, dbParams, curLevel, maxLevel);
		}

        /// <summary>
        /// Matches GetItem_DefaultImplementation, which OnGetEventArgs carries so that server event
        /// code can call the standard get.
        /// </summary>
        internal delegate void GetItemDelImplementation(XmlElement item, XmlDocument inDom, XmlDocument outDom, ItemTypeInfo itemType
            , bool maxGeneration, bool forceIgnorePermissions, InnovatorDatabase conn, InnovatorDBCommandParameterCollection pars, int curLevel, int maxLevel);

        /// <summary>
        /// The standard get: reads the request flags, runs onBeforeGet, builds columns and SQL,
        /// runs a paged, limited or plain query while counting items the user can see but not get,
        /// serializes rows, expands item properties and relationships, adds paging attributes at
        /// top level, runs onAfterGet, and applies list-value styling. An empty top-level result
        /// ends early with the no-items fault.
        /// </summary>
        [SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
        private void GetItem_DefaultImplementation(XmlElement item, XmlDocument inDom, XmlDocument outDom, ItemTypeInfo itemType
            , bool maxGeneration, bool forceIgnorePermissions, InnovatorDatabase conn, InnovatorDBCommandParameterCollection pars, int curLevel, int maxLevel)
        {
            InnovatorDataSet rs = null;
            
            // serverEvents="0" turns off only the onBeforeGet and onAfterGet calls made here;
            // expand is on only for "1", while related_expand is on unless "0".
            bool doServerEvents = !(Operators.CompareString(item.GetAttribute("serverEvents"), "0", false) == 0);
            bool doExpand = string.Equals(item.GetAttribute("expand"), "1", StringComparison.OrdinalIgnoreCase);
			bool doExpandRelated = !string.Equals(item.GetAttribute("related_expand"), "0", StringComparison.OrdinalIgnoreCase);
			bool excludeStdProps = string.Equals(item.GetAttribute("stdProps"), "0", StringComparison.OrdinalIgnoreCase);
            Dictionary<XmlDocument, object> evsData = new Dictionary<XmlDocument, object>();
            evsData.Add(inDom, null);
            // Handlers receive inDom as the dictionary key with no extra data; since item belongs
            // to inDom, a change made by onBeforeGet shows up in everything read from item below.
            CCO.ServerEvents.Execute(itemType, "onBeforeGet", EventSpecificData.None, evsData, doServerEvents);

            // if a generation attribute is passed use it to select the specific generation ignoring any other attributes.
            string generationStr = XML.GetNodeElement(item, "generation"); 
            if (!String.IsNullOrEmpty(generationStr))
                maxGeneration = false;

            // maxRecords defaults to -1, meaning no limit; a value too large for Int32 becomes
            // Int32.MaxValue.
            int recordLimit = GetPagingAttribute(item, "maxRecords", -1);
            string select = item.GetAttribute("select");
            string configPath = item.GetAttribute("config_path");
            
            bool selectIsEmpty = String.IsNullOrEmpty(select);
            IList<SubSelect> props2Select = GetPropsToSelect(itemType.Name, select, configPath);
            // Relationship types for generated relationship requests are worked out now, from the
            // same select and config_path, and used only if the criteria hold no explicit
            // relationship requests.
            IEnumerable<ConfigPathElement> absentPropsShouldBeExpanded = GetRelhsipPropsToSelect(itemType.Id, select, configPath);
            List<string> languages2Select = GetLanguagesToSelect(item.GetAttribute("language"));
            List<SelectedColumnInfo> columnsInfo = GetColumnsToSelect(itemType, props2Select, languages2Select, excludeStdProps);
            

            bool ignorePermissions = DoIgnorePermissionsOnGet(forceIgnorePermissions, itemType);
            // Columns are chosen once and passed in, so the SQL and the reader that later turns
            // rows into Items work from the same list.
            QueryDataInfo queryDataInfo = GetSelectSql(itemType, item, maxGeneration, ignorePermissions, columnsInfo);

            string sqlClause = queryDataInfo.FromTables.ToString();
            // The can-get count SQL is derived from the same QueryDataInfo and shares its
            // parameter collection, so it must be taken after GetSelectSql has registered every
            // parameter.
            string countOfCanGetItemsSql = queryDataInfo.GetSqlForCountOfCanGetItems();
            InnovatorDBCommandParameterCollection dbParamsForCanGetCheckSql = queryDataInfo.DbCommandParameters;
            // -1 marks the no-access count as not computed; it is computed only when a page is
            // requested, and only then is items_with_no_access_count added to the response.
            int itemsWithNoAccessNum = -1; //-1 means they are not calculated

            //page business
            int page2Return = GetPagingAttribute(item, "page", 0);
            // page and pagesize default to 0; paging needs both to be positive, while page alone
            // still triggers the no-access count.
            int pageSize = GetPagingAttribute(item, "pagesize", 0);

            //FINAL SELECT PERFORMANCE. Track num of all items using permissions for warning.

            if (page2Return > 0)
            {
                // First counts the rows passing the show-permission check; subtracting the rows
                // the user can get later leaves the number visible but not gettable. Example: 50
                // visible and 45 gettable give 5.
                string selectOutOfCanGetRecords = queryDataInfo.GetSqlForCountOfShowPermissionsItems();
                rs = conn.ExecuteSelectCommand(selectOutOfCanGetRecords, dbParamsForCanGetCheckSql);
                itemsWithNoAccessNum = Conversions.ToInteger(rs[0, 0]);
            }

            int allRecordsNum = 0;
            int pageNum = 1;
            // Both page and pagesize must be positive; a page without pagesize falls to the plain
            // query, still with counting.
            bool isPaged = pageSize > 0 && page2Return > 0;
            if (isPaged)
            {
                // The page query receives the ORDER BY separately and returns the total count of
                // gettable rows through allRecordsNum.
                rs = conn.ExecutePageSelectByParams(sqlClause, page2Return, pageSize, queryDataInfo.OrderBy, ref allRecordsNum, recordLimit, dbParamsForCanGetCheckSql, countOfCanGetItemsSql);

                // The total gettable count is subtracted from the visible count, leaving the items
                // that are visible but not gettable.
                itemsWithNoAccessNum = itemsWithNoAccessNum - allRecordsNum;//subtract can get count from all count
                if (pageSize > 0)
                {
                    // With maxRecords set, the reported total is capped at the limit, and a total
                    // that reaches the limit reports no inaccessible items. Example: 45 rows with
                    // maxRecords 30 report 30.
                    if (recordLimit != -1 && allRecordsNum > recordLimit)
                    {
                        allRecordsNum = recordLimit;
                    }

                    if (recordLimit != -1 && allRecordsNum >= recordLimit)
                    {
                        itemsWithNoAccessNum = 0;
                    }

                    //определяем кол-во страниц для вывода
                    pageNum = allRecordsNum / pageSize;
                    // Page count is total divided by page size, rounded up: 45 rows with size 20
                    // give 2 full pages plus a remainder of 5, so 3 pages.
                    if (allRecordsNum % pageSize > 0)
                        pageNum = pageNum + 1;
                }
                // A page beyond the last is moved to the last, e.g. page 5 of 3 becomes 3.
                if (page2Return > pageNum) //счетчик не превышал кол-во страниц
                    page2Return = pageNum;

                // With zero rows pageNum is 0, so the clamp above gives 0 and this resets it to 1.
                if (page2Return < 1)
                    page2Return = 1;

            }
            else
            {
                // Without paging, maxRecords is applied by LimitSelectRows, which rewrites the SQL
                // for the database in use and may add parameters to the shared collection.
                if (recordLimit > -1)
                    sqlClause = conn.LimitSelectRows(sqlClause, recordLimit, dbParamsForCanGetCheckSql);

                rs = conn.ExecuteSelectCommand(sqlClause, dbParamsForCanGetCheckSql);

                //FINAL SELECT PERFORMANCE. Track num of all items using permissions for warning.
                if(itemsWithNoAccessNum > -1)
                {
                    // When the limited result is full, the true gettable total is counted
                    // separately; a total at or above the limit reports 0, otherwise it is
                    // subtracted. Example: limit 10 with 25 gettable reports 0. A result that is
                    // not full counts its own rows as the gettable total.
                    if (rs.RowsNumber == recordLimit)
                    {
                        var countOfCanGetRecords = conn.ExecuteSelectCommand(countOfCanGetItemsSql, dbParamsForCanGetCheckSql);
                        var countOfCanGetRecordsAsInt = Conversions.ToInteger(countOfCanGetRecords[0]);
                        if (countOfCanGetRecordsAsInt >= recordLimit)
                            itemsWithNoAccessNum = 0;
                        else
                            itemsWithNoAccessNum = itemsWithNoAccessNum - countOfCanGetRecordsAsInt;
                    }
                    else
                        itemsWithNoAccessNum = itemsWithNoAccessNum - rs.RowsNumber;
                }
            }

            //if no items were found, then return an error
            if (rs.Eof && curLevel == -1)
            {
                // Only the top level reports an empty result here, with the no-access count
                // attached when computed; nested levels continue and are checked after onAfterGet.
                SetNoItemsFoundFaultCode(outDom, itemType.Name, item);
                if (itemsWithNoAccessNum > -1)
                    XML.SetMessage(outDom, "items_with_no_access_count", itemsWithNoAccessNum.ToString(CultureInfo.InvariantCulture));

                return;
            }
            
            // The rows are written into outDom before any expansion, since both expansion steps
            // work on these Item nodes.
            XmlElement itemDomParent = GetItem_Implementation_CreateXmlDom(itemType, rs, columnsInfo, doExpand, selectIsEmpty, outDom);

            // Item properties are expanded before relationships, so relationship rows fetched
            // afterwards go through their own request and expansion.
            GetItem_Implementation_GetRelateItemIfRequired(itemDomParent, item, columnsInfo, doExpand, doExpandRelated, curLevel, maxLevel);

            // Generated relationship requests pass through GetItemInternal, which restarts
            // curLevel at -1 and relies on the lowered levels attribute to end the recursion.
            GetItem_Implementation_ProcessRelationships(item, itemDomParent, doExpand, doExpandRelated, curLevel, maxLevel, absentPropsShouldBeExpanded);
				
			// Paging attributes go only on top-level paged results; continuing the example above,
			// each Item gets page="3" pagemax="3" itemmax="45".
			if (curLevel == -1 && itemDomParent != null && isPaged)
			{
				string page = page2Return.ToString(CultureInfo.InvariantCulture);
				string pageMax = pageNum.ToString(CultureInfo.InvariantCulture);
				string itemmax = allRecordsNum.ToString(CultureInfo.InvariantCulture);

				var nodes = itemDomParent.SelectNodes("./Item");
				foreach (XmlElement el in nodes)
				{
					el.SetAttribute("page", page);
					el.SetAttribute("pagemax", pageMax);
					el.SetAttribute("itemmax", itemmax);
				}
			}

            //Out if DOM is not empty, we assign info about item's amount with no access
            if (itemsWithNoAccessNum > -1)
                XML.SetMessage(outDom, "items_with_no_access_count", itemsWithNoAccessNum.ToString(CultureInfo.InvariantCulture));

            //do after get server events
            evsData = new Dictionary<XmlDocument, object>();
            evsData.Add(outDom, null);
            // onAfterGet receives outDom after expansion and paging, so handlers see the complete
            // response.
            CCO.ServerEvents.Execute(itemType, "onAfterGet", EventSpecificData.None, evsData, doServerEvents);

			// When outDom's root is a bare Item, MakeBordersInternal builds response borders and
			// the Item is moved into the element it returns.
			var cl = outDom.SelectSingleNode("/Item");
			if (cl != null)
			{
				itemDomParent = CCProxy.MakeBordersInternal(outDom);
				itemDomParent.AppendChild(cl);
			}

            // A response with neither a fault nor any Result/Item gets the no-items fault at any
            // level, including nested requests whose query returned no rows.
            if (!(XML.HasAnyFault(outDom) || outDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item") != null))
                SetNoItemsFoundFaultCode(outDom, itemType.Name, item);

            // Runs last so the styling applies to the final items, including those left by
            // onAfterGet; a faulted response is skipped.
            GetItem_Implementation_HandlePropertiesOfTypeList(itemType, outDom);
		}

        /// <summary>
        /// Permissions are ignored when the caller forces it, for a dependent relationship type
        /// that uses its source's access, or when the current user's identities include the super
        /// user identity.
        /// </summary>
        private static bool DoIgnorePermissionsOnGet(bool forceIgnorePermissions, ItemTypeInfo itemType)
        {
            if (forceIgnorePermissions || (itemType.Is_dependent && itemType.IsRelationshipAndUseSrcAccess))
                return true;

            var userIdentityList = Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList;
            return Permissions.IdentityListHasId(userIdentityList, new[] { SysIdentities.Super_User });
        }

        /// <summary>
        /// Turns criteria child elements into one parenthesized SQL condition, joining terms with
        /// separator, e.g.
        /// &lt;name&gt;A&lt;/name&gt;&lt;or&gt;&lt;state&gt;X&lt;/state&gt;&lt;state&gt;Y&lt;/state&gt;&lt;/or&gt;
        /// gives "(&lt;name term&gt; AND (&lt;X term&gt; OR &lt;Y term&gt;))". and/or/not elements
        /// recurse, unknown properties are skipped, nested Items become id subqueries, and every
        /// value is bound in queryDataInfo.DbCommandParameters. Returns "" when nothing applies.
        /// </summary>
        private string GetCondition(Cache cache, IInnovatorDatabase innovatorDatabase, IUtilities utilities, XmlElement item, ItemTypeInfo itemTypeInfo,
            string separator, QueryDataInfo queryDataInfo)
        {
            string result = "";

            XmlNodeList relshipNodes = item.SelectNodes("Relationships/Item[@action='get' and (not(@isCriteria) or @isCriteria != '0')]");
            // Each relationship get that counts as criteria becomes an id filter on the parent:
            // e.g. a Relationships Item of type R with <qty>5</qty> adds <id condition="in">SELECT
            // source_id FROM <R table> WHERE (<qty term>)</id>, which the loop below converts like
            // any other id criterion.
            if (relshipNodes.Count > 0)//when there are some relationships, then replace them with "select..." queries
            {
                // The criteria are cloned before id elements are added, so the caller's request
                // element keeps its original children.
                item = (XmlElement)item.CloneNode(true);
                foreach (var relshipNode in relshipNodes.Cast<XmlElement>())
                {
                    var relTypeInfo = cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Name, relshipNode.GetAttribute("type"));
                    var relItemTypeInfo = cache.GetItemTypeFromCache(CriteriaType.Name, relTypeInfo.Name);
                    string relCondition = GetCondition(cache, innovatorDatabase, utilities, relshipNode, relItemTypeInfo,
                        " AND ", queryDataInfo);
                    if (!String.IsNullOrEmpty(relCondition))
                    {
                        var newId = XML.AppendNewNode(item, "id");
                        newId.SetAttribute("condition", "in");
                        newId.InnerText = "SELECT source_id FROM " + innovatorDatabase.GetTableName(relItemTypeInfo) + " WHERE " + relCondition;
                    }
                }
            }

            // Relationships is excluded from the properties; only child elements are considered,
            // so id, type and other attributes never become conditions here.
            foreach (XmlElement nd in item.SelectNodes("./*[local-name()!='Relationships']"))
            {
                var propertyName = nd.LocalName;
                string langCode = nd.GetAttribute("xml:lang");
                // An element in the multilingual namespace maps to the column of its xml:lang
                // language, e.g. a name element with xml:lang gives that language's translation
                // column.
                if (Operators.CompareString(nd.NamespaceURI, "http://www.aras.com/I18N", false) == 0)
                {
                    propertyName = I18NHelper.GetRealColumnNmByLangCode(propertyName, langCode);
                }

                string propCriteria = null;
                // and/or nest with their own separator; the element's own children are the terms.
                if (String.Equals(propertyName, "and", StringComparison.OrdinalIgnoreCase))
                {
                    propCriteria = GetCondition(cache, innovatorDatabase, utilities, nd, itemTypeInfo, " AND ", queryDataInfo);
                }
                else if (String.Equals(propertyName, "or", StringComparison.OrdinalIgnoreCase))
                {
                    propCriteria = GetCondition(cache, innovatorDatabase, utilities, nd, itemTypeInfo, " OR ", queryDataInfo);
                }
                else if (String.Equals(propertyName, "not", StringComparison.OrdinalIgnoreCase))
                {
                    // not joins its terms with AND and negates the group as "not(...)"; an empty
                    // group adds nothing.
                    propCriteria = GetCondition(cache, innovatorDatabase, utilities, nd, itemTypeInfo, " AND ", queryDataInfo);
                    if (propCriteria.Length > 0)
                        propCriteria = "not(" + propCriteria + ")";
                }
                else
                {
                    PropertyInfo propInfo = null;
                    try
                    {
                        // A child that names no property of the type is skipped instead of failing
                        // the request.
                        propInfo = cache.GetPropertyInfoFromCache(itemTypeInfo.Id, propertyName);
                    }
                    catch (ItemNotFoundException)
                    {
                        continue;
                    }
                    
                    string propValue = "";
                    string propCondition = nd.GetAttribute("condition");
                    // A missing condition attribute means "eq".
                    if (String.IsNullOrEmpty(propCondition))
                        propCondition = "eq";

                    // if select attribute is specified and action=get
                    //  get an exapanded result nested within the criteria.
                    if (nd.NodeType == XmlNodeType.Element)
                    {
                        // A nested Item under a property makes a criterion by id: its id attribute
                        // when present, otherwise an "in" over id subqueries built from its own
                        // criteria. isCriteria="0", or criteria that yield no subquery, set
                        // condition "skip", so the nested Item only shapes the expansion in
                        // GetItem_Implementation_GetRelateItemIfRequired.
                        var itemCondition = propInfo.GetItemCondition(cache, nd);
                        if(itemCondition != null)
                        {
                            var isCriteria = itemCondition.GetAttribute("isCriteria");
                            if (!string.Equals(isCriteria, "0", StringComparison.OrdinalIgnoreCase))
                            {
                                propValue = itemCondition.GetAttribute("id");
                                if (string.IsNullOrEmpty(propValue))
                                {
                                    var itemIdConditions = GetItemCondition(itemCondition, propInfo, queryDataInfo,
                                        cache, innovatorDatabase, utilities);

                                    if (itemIdConditions.Count == 0)
                                        isCriteria = "0";
                                    else
                                    {
                                        // Several candidate item types give one subquery each,
                                        // combined as "( SELECT id ... UNION ALL SELECT id ...)".
                                        propValue = "(" + String.Join(" UNION ALL ", itemIdConditions) + ")";
                                        propCondition = "in";
                                    }
                                }
                            }

                            if (string.Equals(isCriteria, "0", StringComparison.OrdinalIgnoreCase))
                                propCondition = "skip";
                        }
                        else
                            propValue = nd.InnerText;
                    }
                    else
                        propValue = nd.InnerText;
                    
                    // The property turns condition and value into SQL for this item type's table,
                    // adding its parameters to the shared collection.
                    propCriteria = propInfo.ConvertCriteriaToSqlClause(cache, innovatorDatabase, utilities, innovatorDatabase.GetTableName(itemTypeInfo)
                        , propCondition, propValue, langCode, queryDataInfo.DbCommandParameters);
                }

                if (!string.IsNullOrEmpty(propCriteria))
                {
                    // Empty terms are dropped, so no stray separator appears.
                    if (!String.IsNullOrEmpty(result))
                        result = result + separator;
                    result = result + propCriteria;
                }
            }

            // The whole result is parenthesized, keeping OR groups intact when joined into the AND
            // list of BuildWhereCondition.
            if (!string.IsNullOrEmpty(result))
                result = "(" + result + ")";
            return result;
        }

        /// <summary>
        /// Builds one " SELECT id FROM &lt;table&gt; WHERE &lt;criteria&gt;" subquery per candidate
        /// item type of an item property. The candidate is the data source type, or, for a property
        /// without one, the list queryDataInfo keeps under the property name. Types whose criteria
        /// produce nothing are left out, and an empty result tells GetCondition to skip the
        /// criterion.
        /// </summary>
        private IList<string> GetItemCondition(XmlElement itemNd, PropertyInfo propertyInfo, QueryDataInfo queryDataInfo, Cache cache, 
            IInnovatorDatabase innovatorDatabase, IUtilities utilities)
        {
            var itemTypeIds = new List<string>();
            var itemTypeInfo = propertyInfo.GetDataSourceItemType(cache);
            if (itemTypeInfo == null)
            {
                // The candidate list is looked up by property name only when that map exists;
                // otherwise the property has no candidates.
                if (queryDataInfo.InformationAboutItemPropsWithEmptyDataSource != null)
                    itemTypeIds = queryDataInfo.InformationAboutItemPropsWithEmptyDataSource[propertyInfo.Name];
            }
            else
                itemTypeIds.Add(itemTypeInfo.Id);

            var itemIdConditions = new List<string>();
            if(itemTypeIds != null)
            {
                foreach (var itemTypeId in itemTypeIds)
                {
                    itemTypeInfo = cache.GetItemTypeFromCache(CriteriaType.Id, itemTypeId);
                    string itemConditionSql = GetCondition(cache, innovatorDatabase, utilities, itemNd, itemTypeInfo, " AND ", queryDataInfo);
                    if (!string.IsNullOrEmpty(itemConditionSql))
                    {
                        itemIdConditions.Add(" SELECT id \r\n FROM " + innovatorDatabase.GetTableName(itemTypeInfo)
                            + "\r\n WHERE " + GetCondition(cache, innovatorDatabase, utilities, itemNd, itemTypeInfo, " AND ", queryDataInfo));
                    }
                }
            }
            return itemIdConditions;
        }

        /// <summary>
        /// Returns every generation of the item's config: the ids come from GetItemVersions and run
        /// as one idlist request with maxGeneration false and depth 0, permission-checked. The
        /// order is the item type's default order columns plus generation, e.g. ["name"] gives
        /// "name, generation" and no columns gives "generation"; generation is not added when
        /// already listed.
        /// </summary>
        internal void GetItemAllVersionsInternal(XmlDocument itemDom, XmlDocument responseDom)
        {
            XmlElement inItem = CCO.XML.GetNotNullRequestItem(itemDom);

            ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(inItem);
            string itemId = CCO.XML.GetNotEmptyId(inItem);

            string[] historyIds = GetItemVersions(itemType, itemId, false);

            XmlDocument inDom = XML.CreateNewXMLDocument("<Item type='" + itemType.Name + "' idlist='" + string.Join(",", historyIds) + "'/>");
            var outItem = inDom.DocumentElement;

            string defaultOrderBy = "generation";
            IList<string> orderBy = itemType.GetListOfColumnsToOrderBy(CCO.Cache);
            if(orderBy.Count > 0 && orderBy.IndexOf("generation") == -1)
            {
                defaultOrderBy = String.Join(",", orderBy) + ", generation";
            }

            outItem.SetAttribute("order_by", defaultOrderBy);

            // Only type, idlist and order_by reach the request; select, levels and other
            // attributes of the incoming request are not carried over.
            CallGetItemAndDoNotIgnorePermissions(ref outItem, false, -1, 0, ref responseDom);
        }

        internal void GetItemLastVersionInternal(XmlDocument itemDom, XmlDocument responseDom)
        {
            XmlElement criteriaItem = CCO.XML.GetNotNullRequestItem(itemDom);

            ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(criteriaItem);
            string itemId = CCO.XML.GetNotEmptyId(criteriaItem);

            // The request itself runs on the current generation's id, with its select, levels and
            // the user's permissions. The is_current filter gives one row, so [0] is that generation.
            XmlDocument lastVersionDom = (XmlDocument)itemDom.Clone();
            // The clone keeps the caller's request unchanged while the id is swapped for the
            // current generation's id.
            CCO.XML.GetNotNullRequestItem(lastVersionDom).SetAttribute("id", GetItemVersions(itemType, itemId, true)[0]);
            GetItemInternal(lastVersionDom, responseDom);
        }

        /// <summary>
        /// Lists the ids of every generation that shares the given item's config_id, or only the
        /// is_current one. A non-versionable type throws ItemTypeNotVersionableException, and an id
        /// with no rows throws ItemNotFoundException, so a returned array always has at least one
        /// entry.
        /// </summary>
        internal string[] GetItemVersions(ItemTypeInfo itemType, string id, bool onlyIsCurrent)
        {
            if (!itemType.Is_versionable) 
                throw ServerExceptionFactory.Create(CCO.ErrorLookup, typeof(ItemTypeNotVersionableException));

            /* Get info about item */
            var dbParams = new InnovatorDBCommandParameterCollection();

            dbParams.Add("@id", InnovatorDataType.item_, id);

            string tableName = InnDatabase.GetTableName(itemType);

            // The self-join finds the given row (st) and returns every row (ft) with the same
            // config_id; there is no ORDER BY, so the order is whatever the database returns.
            var sql = "SELECT ft.id \r\n" +
                           "FROM   " + tableName + " ft \r\n" +
                           "       INNER JOIN " + tableName + " st \r\n" +
                           "         ON ft.config_id = st.config_id \r\n" +
                           "WHERE  st.id = @id \r\n";

            if (onlyIsCurrent)
            {
                sql += "       AND ft.[is_current] = @is_current ";
                dbParams.Add("@is_current", InnovatorDataType.boolean_, "1");
            }

            InnovatorDataSet rs = InnDatabase.ExecuteSelectCommand(sql, dbParams);

            if (rs.Eof)
                throw ItemNotFoundException.Create(CCO.ErrorLookup, new FailedItemDetails(itemType.Name, CriteriaType.Id, id));
            
            var historyIds = new string[rs.RowsNumber];

            for (var i = 0; i <= rs.RowsNumber - 1; i++)
            {
                historyIds[i] = Conversions.ToString(rs["id"]);
                rs.MoveNext();
            }

            return historyIds;
        }

        /// <summary>
        /// Gets the item ignoring permissions.
        /// </summary>
        /// <param name="itemTypeName">Name of the item type.</param>
        /// <param name="itemId">The item id.</param>
        /// <param name="selectProperties">string contains the properties needed to build XML.</param>
        /// <param name="outDom"></param>
        [SuppressMessage("Microsoft.Design", "CA1059:MembersShouldNotExposeCertainConcreteTypes", MessageId = "System.Xml.XmlNode")]
        public void GetSingleItem(string itemTypeName, string itemId, string selectProperties, XmlDocument outDom)
        {
            if (outDom == null)
                throw new ArgumentNullException("outDom");

            // The Item is created in outDom only as a source; GetItem_Implementation imports a
            // copy, runs it at top level with depth 0 and maxGeneration false, and writes the
            // response into outDom.
            var item = outDom.CreateElement("Item");
            item.SetAttribute("type", itemTypeName);
            item.SetAttribute("id", itemId);
            item.SetAttribute("action", "get");
            if (!string.IsNullOrEmpty(selectProperties))
                item.SetAttribute("select", selectProperties);

            GetItem_Implementation(item, false, -1, 0, true, outDom);
        }

        /// <summary>
        /// Returns the relationship rows of one item: the request Item is copied, its id and
        /// relName are removed, its type becomes relName, and a source_id property with the
        /// original id becomes the filter. Other attributes, such as select or levels, go with the
        /// copy.
        /// </summary>
        internal void GetItemRelationshipsInternal(XmlDocument inDom, XmlDocument outDom)
        {
            XmlElement inItem = CCO.XML.GetNotNullRequestItem(inDom);
            string idValue = CCO.XML.GetNotEmptyId(inItem);

            // A missing relName gives a fault in outDom rather than an exception.
            string relNameValue = (inItem.GetAttribute("relName"));
            if (string.IsNullOrEmpty(relNameValue))
            {
                string fundamentalStr = CCO.ErrorLookup.Lookup("GetItemRelationships_TypeNotSpecified");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, fundamentalStr, "item.GetAttribute of relName returned an empty string");
                return;
            }

            // Call get item for relationship table now
            XmlDocument tmpDom = CreateXMLDocument();

            tmpDom.AppendChild(tmpDom.ImportNode(inItem, true));
            inItem = tmpDom.DocumentElement;
            inItem.RemoveAttribute("id");
            inItem.RemoveAttribute("relName");
            inItem.SetAttribute("type", relNameValue);

            XML.SetItemProperty(inItem, "source_id", idValue);

            GetItemInternal(tmpDom, outDom);
        }

        #endregion            

        /// <summary>
        /// Works exactly like a plain get request; config_path and select are read inside the
        /// normal flow.
        /// </summary>
        public void GetItemConfig(XmlDocument inDom, XmlDocument outDom)
		{
			GetItemInternal(inDom, outDom);
		}

        #region getItemRepeatConfig
        /// <summary>
        /// Gets a repeated property configured item and assembles its returned config method results into that item.
        /// </summary>
        public void GetItemRepeatConfig(XmlDocument itemDom, XmlDocument responseDom)
        {
            if (responseDom == null)
                throw new ArgumentNullException("responseDom");

            // A constructor that throws ArgumentException ends the call with responseDom
            // untouched.
            GetItemRepeatConfigImplementation getItemRepeatConfigImpl = null;
            try
            {
                getItemRepeatConfigImpl = new GetItemRepeatConfigImplementation(CCO.XML, CCO.Cache, CCO.DB, CCO.GetItem, itemDom);
            }
            catch (ArgumentException)
            {
                return;
            }

            XmlElement itemNode = getItemRepeatConfigImpl.GetItemRepeatConfig();

            var localItemNode = CCO.XML.GetNotNullRequestItem(itemDom);
            ItemTypeInfo localItemType = CCO.Cache.GetItemTypeFromCache(localItemNode);

            XmlDocument tmpDom = CreateXMLDocument();
            // The response is rebuilt from the assembled item, and the item type's onAfterMethod
            // event runs with events forced on.
            responseDom.RemoveAll();
            responseDom.AppendChild(responseDom.ImportNode(itemNode, true));

            var evsData = new Dictionary<XmlDocument, object>();
            evsData.Add(responseDom, null);
            CCO.ServerEvents.Execute(localItemType, "onAfterMethod", EventSpecificData.None, evsData, true);

            // When a handler left an Envelope as the root, the response is complete; otherwise the
            // root is wrapped below.
            if (Operators.CompareString(responseDom.DocumentElement.LocalName, "Envelope", false) == 0)
                return;

            //add from responseDom to tmpDom its Soap Body Result
            CCProxy.MakeBordersInternal(tmpDom);

            // Moving the old root under the imported envelope's Body/Result leaves responseDom
            // without a root, so the envelope can then be appended as its only root.
            XmlNode methodRsl = responseDom.ImportNode(tmpDom.DocumentElement, true);
            var methodRslBody = methodRsl.SelectSingleNode("*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");
            methodRslBody.AppendChild(responseDom.DocumentElement);
            responseDom.AppendChild(methodRsl);
        }
        #endregion

        #region getItemTypeForClient
        /// <summary>
        /// GetItemTypeForClient
        /// </summary>
        internal void GetItemTypeForClient(XmlDocument inDom, XmlDocument outDom)
        {
            // Criteria must be an ItemType Item identified by an id element, or else a name
            // element; with neither, a fault is set and thrown as InnovatorServerException.
            var criteriaNode = (XmlElement)inDom.SelectSingleNode("//Item[@type='ItemType']");
            if (criteriaNode == null)
            {
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Criteria is not specified");
                return;
            }
            ItemTypeInfo itemTypeInfo = null;
            string itemTypeId = XML.GetNodeElement(criteriaNode, "id");
            string itemTypeName = null;

            if (string.IsNullOrEmpty(itemTypeId))
            {
                itemTypeName = XML.GetNodeElement(criteriaNode, "name");
                if (string.IsNullOrEmpty(itemTypeName))
                {
                    XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Criteria is not specified");
                    throw new InnovatorServerException(outDom);
                }
                itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, itemTypeName);
                itemTypeId = itemTypeInfo.Id;
            }
            else
            {
                itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, itemTypeId);
            }

            // The assembled ItemType Item is imported into outDom, and class_structure is added as
            // serialized XML built from the cached class structure and the item's label.
            XmlElement itemTypeElement = GetItemTypeForClient_Implementation(itemTypeId);

            XmlElement itemResponseDomParent = CCProxy.MakeBordersInternal(outDom);

            var itemTypeElemClone = (XmlElement)outDom.ImportNode(itemTypeElement, true);
            //add class structure to the item
            XML.SetItemProperty(itemTypeElemClone, "class_structure", itemTypeInfo.ClassStructure.ToXml(XML.CreateNewXMLDocument(), itemTypeInfo,
                XML.GetNodeElement(itemTypeElemClone, "label"),
                CCO.Cache, CCO.GetItem, CCO.ErrorLookup).OuterXml);
            itemResponseDomParent.AppendChild(itemTypeElemClone);
        }

        /// <summary>
        /// Gets the related relationship type aml.
        /// </summary>
        /// <param name="criteriaValue">The criteria value.</param>
        /// <param name="criteriaName">Name of the criteria.</param>
        /// <returns></returns>
        internal static string GetRelationshipTypeAml(string criteriaValue, string criteriaName)
        {
            // A name or id criterion becomes a matching child element; any other criteria name
            // adds none, which is how the ItemType request uses it as a relationship request
            // restricted only by its source.
            string criteriaCondition = null;
            if (Operators.CompareString(criteriaName, "name", false) == 0)
                criteriaCondition = "<name>" + criteriaValue + "</name>";
            else if (Operators.CompareString(criteriaName, "id", false) == 0)
                criteriaCondition = "<id>" + criteriaValue + "</id>";
            else
                criteriaCondition = "";

            // The text is inserted as given, and related_expand='0' with isCriteria='0' keeps the
            // relationship type from filtering or expanding its parent beyond the listed
            // relationships.
            return "<Item type='RelationshipType' action='get' select='name,label,auto_search,copy_permissions,core,default_page_size,description,grid_view,hide_in_all,inc_rel_key_name,inc_related_key_name,is_list_type,max_occurs,min_occurs,new_show_related,related_notnull,related_option,create_related,use_src_access,source_id,relationship_id,related_id' related_expand='0' isCriteria='0'>"
                + criteriaCondition
                + "<Relationships>"
                + "<Item type='Relationship View' action='get' select='form,grid,start_page,parameters,related_id' related_expand='0' isCriteria='0'/>"
                + "<Item type='Relationship Grid Event' action='get' select='grid_event,related_id(name,method_type,method_code)' isCriteria='0'/>"
                + "</Relationships>"
                + "</Item>";
        }

        /// <summary>
        /// Gets the item type AML for client.
        /// </summary>
        private XmlElement GetItemTypeForClient_Implementation(string id)
        {
            // A single nested request fetches the ItemType with its properties, views, actions,
            // reports, events, presentation settings and relationship types. Nested Items under
            // properties such as history_template and method carry isCriteria='0', so they only
            // expand those properties instead of filtering.
            XmlDocument inDom = XML.CreateNewXMLDocument(
                "<Item type='ItemType' action='get' select='name, label, is_versionable,use_src_access,manual_versioning,is_dependent,is_relationship,allow_private_permission,large_icon,auto_search,default_page_size,implementation_type,structure_view,maxrecords,class_structure,show_parameters_tab,open_icon,history_template,instance_data'>"
                + "<id>" + id + "</id>"
                + "<history_template>"
                + "<Item type='History Template' action='get' select='id' isCriteria='0'>"
                + "<Relationships>"
                + "<Item type='History Template Action' action='get' select='related_id' isCriteria='0'>"
                + "<related_id>"
                + "<Item type='History Action' action='get' select='name' isCriteria='1'>"
                + "<OR>"
                + "<name>FormView</name>"
                + "<name>FormPrint</name>"
                + "</OR>"
                + "</Item>"
                + "</related_id>"
                + "</Item>"
                + "</Relationships>"
                + "</Item>"
                + "</history_template>"
                + "<Relationships>"
                + "<Item type='Property' action='get' select='name,label,data_type,data_source,class_path,category_by,column_alignment,column_width,default_search,default_value,foreign_property,help_text,help_tooltip,is_hidden,is_hidden2,is_indexed,is_keyed,is_multi_valued,is_required,item_behavior,keyed_name_order,max_range,min_range,order_by,pattern,prec,range_inclusive,readonly,scale,sort_order,stored_length' isCriteria='0'>"
                + "<Relationships>"
                + "<Item type='Grid Event' action='get' select='grid_event,related_id(name,method_type,method_code),source_id(name,source_id)' isCriteria='0'/>"
                + "</Relationships>"
                + "</Item>"
                + "<Item type='View' action='get' select='role,form_classification,type,sort_order,display_priority,show_ssvc,related_id(name)' isCriteria='0'/>"
                + "<Item type='TOC View' action='get' select='form,start_page,parameters,related_id(name)' isCriteria='0'/>"
                + "<Item type='Item Action' action='get' select='sort_order,related_id' isCriteria='0'>"
                + "<related_id>"
                + "<Item type='Action' action='get' select='name,label,location,body,target,type,method,on_complete' isCriteria='0'>"
                + "<method>"
                + "<Item type='Method' action='get' select='name,method_type,method_code,comments' isCriteria='0'/>"
                + "</method>"
                + "</Item>"
                + "</related_id>"
                + "</Item>"
                + "<Item type='Item Report' action='get' select='sort_order,related_id' isCriteria='0'>"
                + "<related_id>"
                + "<Item type='Report' action='get' select='name,label,description,location,report_query,target,type,xsl_stylesheet,method' isCriteria='0'>"
                + "<method>"
                + "<Item type='Method' action='get' select='name,method_type,method_code,comments' isCriteria='0'/>"
                + "</method>"
                + "</Item>"
                + "</related_id>"
                + "</Item>"
                + "<Item type='ITPresentationConfiguration' action='get' select='sort_order,related_id,client' isCriteria='0'>"
                + "<related_id>"
                + "<Item type='PresentationConfiguration' action='get' select='style,secondary_icon' isCriteria='0' />"
                + "</related_id>"
                + "</Item>"
                + "<Item type='Client Event' action='get' select='client_event,related_id(name)' isCriteria='0'/>"
                + "<Item type='Morphae' action='get' select='related_id(name,label)' isCriteria='0'/>"
                + GetRelationshipTypeAml("", "")
                + "</Relationships>"
                + "</Item>");

            var outDom = XML.CreateNewXMLDocument();
			// Runs with permissions ignored, maxGeneration true and depth 0 to 3; a fault is
			// thrown as InnovatorServerException instead of returned.
			GetItem_Implementation(inDom.DocumentElement, true, 0, 3, true, outDom);

            if (XML.HasAnyFault(outDom)) 
                throw new InnovatorServerException(outDom);

            //get the item node of the response
			var itemResponseNode = CCO.XML.GetNotNullResponseItem(outDom);

            //calculate can add value for user. Add calculated value
            var tmpDom = XML.CreateNewXMLDocument();
			// can_add_for_this_user is "1" when the current user holds can_add on this ItemType,
			// as answered by HasPermissionsForClientInternal.
			tmpDom.LoadXml("<Item id='" + id + "' access_type='can_add' action='getPermissions' />");
			itemResponseNode.SetAttribute("can_add_for_this_user", CCO.Permissions.HasPermissionsForClientInternal(tmpDom) ? "1" : "0");

            //для трекинга ошибок 'неожиданно выкидывает из системы'
            List<string> currentUserIdsFrDb;
            List<string> currentUserIdsFrSesn;
            // PopulateIdentityListsFromDb fills two lists for the user; only the second is
            // compared with the current identity list. Equal counts with every entry present count
            // as the same set; otherwise hack_for_different_identities_in_session_and_db="1" goes
            // on the response item.
            Aras.Server.Security.Permissions.PopulateIdentityListsFromDb(InnDatabase, GetUserID(), out currentUserIdsFrDb, out currentUserIdsFrSesn);
            bool sameIdentitiesAreInSession;
            if (currentUserIdsFrSesn.Count == Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList.Count)
                sameIdentitiesAreInSession = currentUserIdsFrSesn.All(identity => Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList.Contains(identity));
            else
                sameIdentitiesAreInSession = false;
            if (!sameIdentitiesAreInSession)
                itemResponseNode.SetAttribute("hack_for_different_identities_in_session_and_db", "1");
            //-----------

            //call getItemGrid() the rt-click menu to get the relationship tabbbar XML
            var criteriaItem = XML.CreateNewXMLDocument();
            // The relationship tab bar is generated for the item type named in the result, and its
            // first element under the response body, when present, is stored as the
            // relationships_tabbar_xml property.
            criteriaItem.LoadXml("<Item type='" + XML.GetNodeElement(itemResponseNode, "name") + "'/>");

            var outDomTmp = XML.CreateNewXMLDocument();
            CCO.GetItemGrid.GenerateRelationshipsTabbar(criteriaItem, outDomTmp);          

            var relationshipTabsNd = outDomTmp.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*/*");
            if (relationshipTabsNd != null)
                XML.SetItemProperty(itemResponseNode, "relationships_tabbar_xml", relationshipTabsNd.OuterXml);

            return itemResponseNode;
        }
        #endregion

        #region getFormForDisplay
        /// <summary>
        /// getFormForDisplay
        /// </summary>
        internal void GetFormForDisplay(XmlDocument inDom, XmlDocument outDom)
        {
            // Criteria must be a Form Item identified by an id element or a name element; a name
            // is resolved with a parameterized query, and an unknown name throws
            // ItemNotFoundException.
            var criteriaNode = (XmlElement)inDom.SelectSingleNode("//Item[@type='Form']");
            if (criteriaNode == null)
            {
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Criteria is not specified");
                return;
            }
            string formId = XML.GetNodeElement(criteriaNode, "id");

            if (string.IsNullOrEmpty(formId))
            {
                //get form id
                string formName = XML.GetNodeElement(criteriaNode, "name");

                if (string.IsNullOrEmpty(formName))
                    throw ServerExceptionFactory.Create(CCO.ErrorLookup, typeof(MissingCriteriaException));

                string sql = "SELECT id FROM " + InnDatabase.GetTableName("FORM") + " WHERE name = @name";

                var dbParams = new InnovatorDBCommandParameterCollection();
                dbParams.Add("@name", InnovatorDataType.string_, formName);
                InnovatorDataSet rs = InnDatabase.ExecuteSelectCommand(sql, dbParams);

                if (rs.Eof)
                    throw ItemNotFoundException.Create(CCO.ErrorLookup, new FailedItemDetails("Form", CriteriaType.Name, formName));

                formId = Conversions.ToString(rs["id"]);
            }

            // The form and its nested parts are fetched by id and imported into outDom's response
            // structure.
            var form = GetFormForDisplay_Implementation(formId);

            XmlElement itemDomParent = CCProxy.MakeBordersInternal(outDom);
            itemDomParent.AppendChild(outDom.ImportNode(form, true));
        }

        private XmlElement GetFormForDisplay_Implementation(string id)
        {
            // The request fetches the form with its events, bodies, fields and field events in one
            // nested get; isCriteria='0' keeps the relationship requests from filtering the form.
            XmlDocument inDom = XML.CreateNewXMLDocument(
                "<Item type='Form' action='get' select='locked_by_id,keyed_name,name,description,core,stylesheet,height,width,label,category_form'>"
                + "  <id>" + id + "</id>"
                + "  <Relationships>"
                + "    <Item type='Form Event' action='get' select='keyed_name,form_event,related_id(keyed_name,name,method_type,method_code)' isCriteria='0'/>"
                + "    <Item type='Body' action='get' select='keyed_name,bg_color,bg_image,bg_repeat,bg_attach,css' isCriteria='0'>"
                + "      <Relationships>"
                + "        <Item type='Field' action='get' select='keyed_name,name,css,orientation,list_no_blank,field_type,propertytype_id,tab_index,tab_stop,is_visible,text_align,font_color,positioning,z_index,x,y,width,height,clip_rectangle,clip_overflow,border_width,legend,label_position,label,default_value,font_family,font_size,font_weight,bg_color,display_length,textarea_rows,textarea_cols,listbox_size,html_code,is_disabled,container,sort_order,display_length_unit' isCriteria='0'>"
                + "          <Relationships>"
                + "            <Item type='Field Event' action='get' select='keyed_name,field_event,related_id(keyed_name,name,method_type,method_code)' isCriteria='0'/>"
                + "          </Relationships>"
                + "        </Item>"
                + "      </Relationships>"
                + "    </Item>"
                + "  </Relationships>"
                + "</Item>");

            var outDom = XML.CreateNewXMLDocument();
            // Unlike the ItemType request, this goes through CCO.GetItem.GetItemInternal, so
            // permissions apply.
            CCO.GetItem.GetItemInternal(inDom, outDom);

            if (XML.HasAnyFault(outDom))
                throw new InnovatorServerException(outDom);

            return CCO.XML.GetNotNullResponseItem(outDom);
        }
        #endregion

        #region Obsolete public methods

        /// <summary>
        /// Missing arguments give a fault document instead of an exception; name is checked before
        /// the type name. The get runs with maxGeneration true, returning is_current rows for
        /// versionable types, and with the given depth.
        /// </summary>
        [Obsolete("Obosolete starting from 9.3.0 SP5.", false)]
        public XmlDocument GetItemByName(string ctName, string name, int levels, string configPath, string selectAttribute)
        {

            XmlDocument resultDoc = null;
            var inDom = CreateXMLDocument();
            if (string.IsNullOrEmpty(name))
            {
                string strNameNtSpcfd = CCO.ErrorLookup.Lookup("GetItemByName_NameNotSpecified");
                XML.SetErrorMessage(inDom, FaultCodes.Aras_GeneralServerFault, strNameNtSpcfd, "GetItemByName: name was not specified");
                resultDoc = inDom;
                return resultDoc;
            }
            if (string.IsNullOrEmpty(ctName))
            {
                string strNameNtSpcfd = CCO.ErrorLookup.Lookup("GetItemById_ItemTypeNameNotSpecified");
                XML.SetErrorMessage(inDom, FaultCodes.Aras_GeneralServerFault, strNameNtSpcfd, "GetItemByName: ItemType name was not specified");
                resultDoc = inDom;
                return resultDoc;
            }
            inDom.LoadXml("<Empty />");
            var itemNd = inDom.CreateElement("Item");
            itemNd.SetAttribute("type", ctName);
            XmlNode selCndNd = XML.AppendNewNode(itemNd, "name");
            selCndNd.InnerText = name;
            if (!string.IsNullOrEmpty(configPath))
                itemNd.SetAttribute("config_path", configPath);

            if (!string.IsNullOrEmpty(selectAttribute))
                itemNd.SetAttribute("select", selectAttribute);

			// The request element is not attached to inDom; GetItem_Implementation copies it and
			// writes the response into inDom, which is then returned.
			CallGetItemAndDoNotIgnorePermissions(ref itemNd, true, -1, levels, ref inDom);

            resultDoc = inDom;

            return resultDoc;
        }

        /// <summary>
        /// This function retrieves the item for the given ID and creates  
        /// the  Document Object. IT IS OBSOLETE
        /// </summary>
        /// <param name="ctName"></param>
        /// <param name="id"></param>
        /// <param name="levels"></param>
        /// <param name="configPath"></param>
        /// <param name="selectAttr"></param>
        [Obsolete("Obosolete starting from 9.3.0 SP5. Use Innovator.getItemById instead.", false)]
        public XmlDocument GetItemById(string ctName, string id, int levels, string configPath, string selectAttr)
        {
            // Missing arguments give a fault document; otherwise the exact id is fetched with
            // maxGeneration false, the caller's depth, config_path and select.
            XmlDocument resultDoc = null;
            var inDom = CreateXMLDocument();
            if (string.IsNullOrEmpty(id))
            {
                XML.SetErrorMessage(inDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("GetItemById_IDNotSpecified"), "GetItemById: ID was not specified");
                resultDoc = inDom;
                return resultDoc;
            }
            if (string.IsNullOrEmpty(ctName))
            {
                XML.SetErrorMessage(inDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("GetItemById_ItemTypeNameNotSpecified"), "GetItemById: ItemType name was not specified");
                resultDoc = inDom;
                return resultDoc;
            }
            inDom.LoadXml("<Empty />");
            var itemNd = inDom.CreateElement("Item");
            itemNd.SetAttribute("type", ctName);
            itemNd.SetAttribute("id", id);
            if (!string.IsNullOrEmpty(configPath))
                itemNd.SetAttribute("config_path", configPath);
            if (!string.IsNullOrEmpty(selectAttr))
                itemNd.SetAttribute("select", selectAttr);

			CallGetItemAndDoNotIgnorePermissions(ref itemNd, false, -1, levels, ref inDom);
            resultDoc = inDom;

            return resultDoc;
        }

        /// <summary>
        /// This procedure is OBSOLETE 
        /// </summary>
        [Obsolete("Do not use in server code", false)]
        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public string[] MakeFieldListArray(string selectList)
        {
            // Splits a select list at top-level commas, removing spaces and keeping parenthesized
            // sub-selects whole. Unbalanced parentheses return the default {"*", null}. Trace: "a,
            // b(c,d)" gives ["a", "b(c,d)", null], with one null slot left at the end by the final
            // resize.
            string[] resultArray = null;

            if (selectList == null)
                throw new ArgumentNullException("selectList");

            // The default result is {"*", null}; it is returned when a comma follows an unmatched
            // ")" or when the brackets do not balance at the end.
            resultArray = (string[])new[] { "*", null }.Clone();

            string curCh;
            var curVal = "";
            var bracketCount = 0;
            var propCount = 0;
            var vElements = new[] { "" };

            for (var j = 0; j <= selectList.Length - 1; j++)
            {
                curCh = Conversions.ToString(selectList[j]);
                // A comma at depth 0 ends the current entry; the array is grown first so the
                // finished value lands in slot propCount - 1.
                if (String.Equals(curCh, ",", StringComparison.Ordinal) & bracketCount == 0)
                {
                    propCount = propCount + 1;
                    Array.Resize<string>(ref vElements, propCount + 1);
                    vElements[propCount - 1] = curVal;
                    curVal = "";
                    continue;
                }
                // A comma after more ")" than "(", as in "a),b", stops parsing and returns the
                // default.
                if (String.Equals(curCh, ",", StringComparison.Ordinal) & bracketCount < 0)
                {
                    return resultArray;
                }
                if (String.Equals(curCh, "(", StringComparison.Ordinal))
                {
                    bracketCount = bracketCount + 1;
                    curVal = curVal + Conversions.ToString(curCh);
                    continue;
                }
                if (String.Equals(curCh, ")", StringComparison.Ordinal))
                {
                    bracketCount = bracketCount - 1;
                    curVal = curVal + Conversions.ToString(curCh);
                    continue;
                }
                if (!String.Equals(curCh, " ", StringComparison.Ordinal))
                    curVal = curVal + Conversions.ToString(curCh);
            }

            // The last entry has no closing comma, so it is stored after the loop with one more
            // resize.
            if (curVal.Length > 0)
            {
                Array.Resize<string>(ref vElements, propCount + 2);
                vElements[propCount] = curVal;
            }
            // Only balanced input replaces the default result; e.g. "a(b" ends at depth 1 and
            // returns {"*", null}.
            if (bracketCount == 0)
            {
                resultArray = (string[])vElements.Clone();
            }
            return resultArray;
        }

        /// <summary>
        /// This function is OBSOLETE 
        /// </summary>
        /// <param name="itemDom"></param>
        /// <param name="responseDom"></param>
        [Obsolete("Obsolete starting from 9.3.0 SP5.", false)]
        public string GetItemByCriteria(XmlDocument itemDom, XmlDocument responseDom)
        {
            // Runs a normal get and returns the ids of the returned Items, comma-joined; an empty
            // result or a fault gives "".
            if (itemDom == null)
                throw new ArgumentNullException("itemDom");
            if (responseDom == null)
                throw new ArgumentNullException("responseDom");

            GetItemInternal(itemDom, responseDom);

			var itemsId = new List<string>();
			foreach (XmlElement explicitItem in responseDom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item"))
			{
				itemsId.Add(explicitItem.GetAttribute("id"));
			}
            return string.Join(",", itemsId);
        }

        [Obsolete("Obsolete starting from 9.3.0 SP5.", false)]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "nodeName1")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "sql")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "where")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "counter")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "parentNum")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "result")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "nodeName2")]
        public bool GetItemByCriteriaEx(ref XmlDocument inDom, ref XmlDocument outDom, ref StringBuilder sql, ref string where, ref short counter, short parentNum, ref string result, string nodeName1, string nodeName2)
        {
            // Only inDom, outDom and result are used; the return value is true when at least one
            // id came back.
            result = GetItemByCriteria(inDom, outDom);
            return !string.IsNullOrEmpty(result);
        }

        /// <summary>
        /// These ref overloads forward to the internal methods and never reassign their ref
        /// arguments.
        /// </summary>
        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        public void GetItem(ref XmlDocument itemDom, ref XmlDocument passedResponseDom)
        {
            GetItemInternal(itemDom, passedResponseDom);
        }

        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        public void GetRelatedItem(ref XmlDocument itemDom, ref XmlDocument responseDom)
        {
            GetRelatedItemInternal(itemDom, responseDom);
        }

        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        public void GetItemAllVersions(ref XmlDocument itemDom, ref XmlDocument responseDom)
        {
            GetItemAllVersionsInternal(itemDom, responseDom);
        }

        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        public void GetItemLastVersion(ref XmlDocument itemDom, ref XmlDocument responseDom)
        {
            GetItemLastVersionInternal(itemDom, responseDom);
        }

        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        public void GetItemRelationships(ref XmlDocument inDom, ref XmlDocument outDom)
        {
            GetItemRelationshipsInternal(inDom, outDom);
        }
        #endregion

        /// <summary>
        /// One parsed select entry: the property name and the text inside its parentheses, with
        /// nested commas restored, or "" when there was none.
        /// </summary>
        internal class SubSelect
        {
            private readonly string _name;
            private readonly string _subselect;

            public SubSelect(string name, string subSelect)
            {
                _name = name;
                _subselect = subSelect;
            }
            internal string Name { get { return _name; } }
            internal string Subselect { get { return _subselect; } }
        }

        /// <summary>
        /// One relationship request built from config_path and select: relationship type name, its
        /// own select, the remaining config path, and the select meant for that remaining path.
        /// </summary>
        private class ConfigPathElement
        {
            private readonly string _name;
            private readonly string _subselect;
            private readonly string _subConfigPath;
            private readonly string _subSelectStr4SubConfigPath;

            public ConfigPathElement(string name, string subSelect, string subConfigPath, string subSelectStr4SubConfigPath)
            {
                _name = name;
                _subselect = subSelect;
                _subConfigPath = subConfigPath;
                _subSelectStr4SubConfigPath = subSelectStr4SubConfigPath;
            }

            internal string Name { get { return _name; } }
            internal string Subselect { get { return _subselect; } }
            internal string SubConfigPath { get { return _subConfigPath; } }
            internal string SubSelectStr4SubConfigPath { get { return _subSelectStr4SubConfigPath; } }
        }

        /// <summary>
        /// The getHistoryItems action: history is kept in History items now, so it has no logic.
        /// </summary>
        internal static void GetHistoryItems_Implementation()
        {
            // Every call throws NotImplementedException.
            throw new NotImplementedException("This method does not contain any logic due to new implementation of History Tracking.");
        }

        /// <summary>
        /// Pairs a property with how its column is read; GetColumnsToSelect and the foreign-source
        /// step create only Value entries, and GetItem_Implementation_GetRelateItemIfRequired
        /// expands only those.
        /// </summary>
        internal class SelectedColumnInfo
        {
            internal enum Flags
            {
                Value,
                KeyedName,
                TypeName,
                Permission
            }

            private readonly PropertyInfo _prop;
            private readonly Flags _flag;
            /// <summary>
            /// Set for source columns added only to serve foreign properties; such columns are
            /// selected but never expanded.
            /// </summary>
            internal bool IsNotForReturn;
            /// <summary>
            /// The parenthesized sub-select from the select attribute, used as the select of the
            /// request that expands this property when the nested criteria give none.
            /// </summary>
            internal string SubSelectList;

            public SelectedColumnInfo(PropertyInfo prop, Flags flag)
            {
                _prop = prop;
                _flag = flag;
            }

            internal PropertyInfo Prop { get { return _prop; } }
            internal Flags Flag { get { return _flag; } }
        }
    }
}
