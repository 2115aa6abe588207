/*
 * Builds a where-used tree for one item. It first loads the requested item as the root node. A
 * UNION ALL query then finds every source item that points at the item's id, either through
 * relationship tables or through item-typed properties whose data source is one of the item type's
 * possible ids. Those ids are grouped by source type. A second UNION ALL query,
 * permission-filtered through a QueryDataInfo's parameters, loads the display columns for each
 * group. The finished tree is serialized into the response's Result node.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    class CommonWhereUsedImplementation : IWhereUsedImplementation
    {
        private readonly ICache _cache;
        private readonly IErrorLookup _errorLookup;
        private readonly IXml _xmlProxy;
        private readonly IVariables _variables;

        public CommonWhereUsedImplementation(ICache cache, IErrorLookup errorLookup, IXml xmlproxy, IVariables variables)
        {
            _cache = cache;
            _errorLookup = errorLookup;
            _xmlProxy = xmlproxy;
            _variables = variables;
        }

        public void GetWhereUsed(XmlDocument itemDom, XmlDocument responseDom, InnovatorDatabase connection)
        {
            const string falseParamName = "@false";
            const string trueParamName = "@true";

            XmlElement itemElem = _xmlProxy.GetNotNullRequestItem(itemDom);
            ItemTypeInfo itemtype = _cache.GetItemTypeFromCache(itemElem);
            string id = _xmlProxy.GetNotEmptyId(itemElem);

            WhereUsedItem whereUsedResult = new WhereUsedItem(
                DB.GetItemInfoFromDatabaseWithPermissionsCheck(connection, _cache, _variables, _errorLookup, itemtype, StructureBrowser.RequiredPropertiesToSelect, new ItemCriteria(_errorLookup, "id", new string[] { id })));
            whereUsedResult.Loaded = true;
            whereUsedResult.ItemTypeName = itemtype.Name;
            whereUsedResult.Icon = itemtype.Open_icon;
            whereUsedResult.ItemTypeLabel = itemtype.Label;

            // Keys are the source type id concatenated with the source item id, so the second
            // phase can flag rows without a composite key type.
            HashSet<string> useAsterics = new HashSet<string>();
            InnovatorDBCommandParameterCollection commandParams = new InnovatorDBCommandParameterCollection();
            commandParams.Add(falseParamName, InnovatorDataType.boolean_, "0");
            commandParams.Add(trueParamName, InnovatorDataType.boolean_, "1");
            IList<string> allTypeIds = itemtype.PossibleIDsInPropertyDataSource;

            List<string> selectList = new List<string>();
            // One SELECT is emitted per relationship type in which any of these type ids appears,
            // so the first phase finds uses through every type the item can be referenced as.
            foreach (string typeId in allTypeIds)
            {
                List<RelationshipTypeInfo> allRelTypeInfo = _cache.GetUsedasRelTypesListFromCache(typeId).ToListOfRelTypeInfo();

                //Add relationship with instance_data table.
                RelationshipTypeInfo myRelTypeInfo = null;
                ItemTypeInfo myItemType = _cache.GetItemTypeFromCache(CriteriaType.ItemTypeId, typeId);
                // When the item's own type is a relationship with a source, its relationship type
                // is added as well, so the query can reach the item's own parent.
                if (myItemType.Is_relationship)
                {
                    myRelTypeInfo = _cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Name, myItemType.Name);
                    if (!string.IsNullOrEmpty(myRelTypeInfo.Source_id))
                        allRelTypeInfo.Add(myRelTypeInfo);
                }

                for (int i = 0; i <= allRelTypeInfo.Count - 1; i += 1)
                {
                    RelationshipTypeInfo relInfo = allRelTypeInfo[i];
                    // True only for the item's own relationship type; that branch matches on [id]
                    // rather than [related_id] and marks its rows with the asterisk flag.
                    bool useWithRelationship = myRelTypeInfo != null && myRelTypeInfo.Relationship_id == relInfo.Relationship_id;

                    StringBuilder sql = new StringBuilder("SELECT [source_id], ");

                    // With a known source type, the parent item type id is bound as a parameter
                    // aliased as [source_type]; otherwise the bare [source_type] column of the
                    // table itself is selected.
                    if (!string.IsNullOrEmpty(relInfo.Source_id))
                    {
                        string sourceTypeParamName = connection.GetUniqueParameterName("A", "source_type", commandParams);
                        sql.Append(sourceTypeParamName + " AS ");
                        commandParams.Add(sourceTypeParamName, InnovatorDataType.item_, _cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, relInfo.Parent_itemtype_name).Id);
                    }

                    sql.Append("[source_type], ");
                    if (useWithRelationship)
                        sql.Append(trueParamName);
                    else
                        sql.Append(falseParamName);

                    sql.Append(" AS [use_asterics] ");
                    sql.Append(" FROM " + connection.GetTableName(relInfo.Instance_data) + " WHERE ");

                    if (useWithRelationship)
                        sql.Append("[id]");
                    else
                        sql.Append("[related_id]");

                    sql.Append(" = @id");
                    selectList.Add(sql.ToString());
                }
            }
            // Property-based queries share commandParams, so their generated source-type parameter
            // names are made unique against the relationship ones already added.
            selectList.AddRange(GetSqlsToFindWhereUsedViaProperty(connection, allTypeIds, commandParams));

            Dictionary<string, HashSet<string>> whereUsedIds = new Dictionary<string, HashSet<string>>(selectList.Count);
            if (selectList.Count > 0)
            {
                // execute query
                commandParams.Add("@id", InnovatorDataType.item_, id);

                string sql = string.Join(" UNION ALL \r\n", selectList);
                IInnovatorDataSet dataSet = connection.ExecuteSelectCommand(sql, commandParams);

                while (!dataSet.Eof)
                {
                    string sourceId = Conversions.ToString(dataSet["source_id", null]);
                    string sourceType = Conversions.ToString(dataSet["source_type", null]);

                    // Builds a map from source type id to its set of source ids, so an item
                    // reached through several paths is loaded once.
                    Utilities.AddValueToListDictionary(whereUsedIds, sourceType, sourceId);
                    if (Conversions.ToBoolean(dataSet["use_asterics", false]))
                    {
                        useAsterics.Add(sourceType + sourceId);
                    }
                    dataSet.MoveNext();
                }
            }

            // The second phase starts a new parameter collection taken from QueryDataInfo, because
            // the permission clause generated below refers to the parameters that class defines.
            selectList = new List<string>();
            QueryDataInfo queryDataInfo = new QueryDataInfo(_cache, _variables, connection, itemtype, new List<GetItemProxy.SelectedColumnInfo>());
            commandParams = queryDataInfo.DbCommandParameters;

            int index = 0;
            foreach (KeyValuePair<string, HashSet<string>> pair in whereUsedIds)
            {
                ItemTypeInfo curItemType = _cache.GetItemTypeFromCache(CriteriaType.ItemTypeId, pair.Key);

                // hideItemTypeInstancesInWhereUsed parse
                if (!curItemType.HideItemTypeInstancesInWhereUsedAndStructure)
                {
                    ItemCriteria itemCriteria = new ItemCriteria(_errorLookup, "[id]", pair.Value.ToArray());
                    // A per-subquery index suffix keeps the id-list and type-name parameter names
                    // distinct; for example, the third type uses @itemTypeName_2.
                    itemCriteria.ParamName += Conversions.ToString(index);
                    string nameParamName = "@itemTypeName_" + Conversions.ToString(index);

                    // The type name is selected as a bound constant so each result row can be
                    // mapped back to its item type after the UNION.
                    string sql = "SELECT " + nameParamName + " AS [itemTypeName], \r\n" + string.Join(",\r\n", StructureBrowser.RequiredPropertiesToSelect) + "\r\nFROM   " + connection.GetTableName(curItemType.Instance_data) + " it \r\nWHERE  " + itemCriteria.SqlClause + "\r\n       AND " + StructureBrowser.GeneratePermissionsCheckClause(connection, _cache as Cache, _errorLookup, curItemType, "it", queryDataInfo);

                    commandParams.Add(itemCriteria);
                    commandParams.Add(nameParamName, InnovatorDataType.string_, curItemType.Name);
                    index = checked(index + 1);

                    selectList.Add(sql);
                }
            }

            if (selectList.Count > 0)
            {
                // Ordering by itemTypeName, keyed_name, generation sorts the nodes by type first,
                // then by name and generation within each type.
                InnovatorDataSet dataSet = connection.ExecuteSelectCommand(string.Join(" UNION ALL \r\n", selectList) + " ORDER BY itemTypeName, keyed_name, generation", commandParams);
                if (!dataSet.Eof)
                {
                    // Rows are read sequentially, so nodes keep the ORDER BY sequence.
                    WhereUsedItem[] nodes = new WhereUsedItem[dataSet.RowsNumber];
                    for (int i = 0; i <= checked(dataSet.RowsNumber - 1); i += 1)
                    {
                        ItemTypeInfo curItemType = _cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, Conversions.ToString(dataSet["itemTypeName"]));

                        WhereUsedItem node = new WhereUsedItem(dataSet);
                        node.ItemTypeName = curItemType.Name;
                        node.Icon = curItemType.Open_icon;
                        node.ItemTypeLabel = curItemType.Label;
                        // Matches the key built in the first phase; for example, type id T1 and
                        // row id X9 look up "T1X9".
                        if (useAsterics.Contains(curItemType.Id + Conversions.ToString(dataSet["id"])))
                        {
                            node.ShowAsterics = true;
                        }
                        // Non-versionable types get fixed revision A and generation 1, the same
                        // fixed labels the File variant uses.
                        if (!curItemType.Is_versionable)
                        {
                            node.MajorRev = "A";
                            node.Generation = "1";
                        }
                        
                        nodes[i] = node;
                        dataSet.MoveNext();
                    }
                    whereUsedResult.Nodes.AddRange(nodes);
                }
            }

            // The borders element gets a text placeholder. The serialized document is split around
            // that placeholder, and the where-used XML is spliced in at that point before the
            // document is reloaded.
            XmlElement bordersNode = XML.MakeBordersImplementation(responseDom);
            bordersNode.InnerXml = "{ResultDivider}";
            string resultText = responseDom.OuterXml;
            string therest = responseDom.OuterXml;
            therest = therest.Substring(0, therest.IndexOf("{ResultDivider}", StringComparison.Ordinal));
            resultText = resultText.Substring(therest.Length + "{ResultDivider}".Length);

            responseDom.LoadXml(string.Join("", new string[]
        {
            therest,
            whereUsedResult.ToString(true),
            resultText
        }));
        }

        private IEnumerable<string> GetSqlsToFindWhereUsedViaProperty(InnovatorDatabase connection, IList<string> allTypeIds, InnovatorDBCommandParameterCollection cmdParams)
        {
            // The ", i.id" argument is passed so each row carries the owning item type id, which
            // acts as the grouping key.
            IInnovatorDataSet dataSet = WhereUsed.GetPropertiesByDataSource(connection, ", i.id", allTypeIds, _errorLookup);
            if (dataSet.Eof)
            {
                return new List<string>();
            }
            List<string> sqlList = new List<string>(dataSet.RowsNumber);

            string sourceId = string.Empty;
            string sourceTable = string.Empty;
            string curSourceTable = string.Empty;
            string implType = string.Empty;
            List<string> whereSectionList = new List<string>();
            // The loop runs one step past the last row, so the final group is flushed when i
            // equals RowsNumber; on that step sourceTable keeps the last row's value.
            for (int i = 0; i <= dataSet.RowsNumber; i += 1)
            {
                if (i < dataSet.RowsNumber)
                {
                    // sourceTable holds the current row's item type id, while sourceId holds the
                    // id of the group being accumulated.
                    sourceTable = Conversions.ToString(dataSet["id"]);
                }

                // A group is flushed when the type id changes, except on the first row, where
                // sourceId is still empty.
                if (i == dataSet.RowsNumber || !sourceId.Equals(sourceTable, StringComparison.Ordinal) && !string.IsNullOrEmpty(sourceId))
                {
                    // Federated types whose table does not exist are skipped, and the properties
                    // gathered for them are discarded.
                    if (string.Equals("federated", implType, StringComparison.Ordinal) && !connection.TableExists(curSourceTable))
                    {
                        whereSectionList.Clear();
                        if (i == dataSet.RowsNumber)
                        {
                            break;
                        }
                        // After a skipped group, the current row starts a new group, the same way
                        // the normal path does below.
                        sourceId = sourceTable;
                        curSourceTable = Conversions.ToString(dataSet["instance_data"]);
                        implType = Conversions.ToString(dataSet["implementation_type"]);
                        whereSectionList.Add(Conversions.ToString(dataSet["prop_name"]) + " = @id");
                        dataSet.MoveNext();
                        continue;
                    }

                    string sourceTypeParamName = connection.GetUniqueParameterName("B", "source_type", cmdParams);
                    string sql = "SELECT [id]              AS [source_id], \r\n       "+ sourceTypeParamName + " AS [source_type], \r\n       @false            AS [use_asterics] \r\nFROM   " + connection.GetTableName(curSourceTable) + "\r\nWHERE  "+ string.Join(" OR ", whereSectionList);
                    sqlList.Add(sql);
                    whereSectionList.Clear();
                    // The source-type parameter is bound to the group's item type id so the
                    // union's [source_type] column carries it.
                    cmdParams.Add(sourceTypeParamName, InnovatorDataType.item_, sourceId);
                    if (i == dataSet.RowsNumber)
                    {
                        break;
                    }
                }
                sourceId = sourceTable;
                curSourceTable = Conversions.ToString(dataSet["instance_data"]);
                implType = Conversions.ToString(dataSet["implementation_type"]);
                whereSectionList.Add(Conversions.ToString(dataSet["prop_name"]) + " = @id");
                dataSet.MoveNext();
            }
            return sqlList;
        }
    }
}
