/*
 * Runs server-side checks and schema cleanup for property definitions of item types. Before add,
 * the name is lowercased and validated, MD5 properties may not carry a keyed name order, and
 * list-kind properties get a default stored length; the first failure writes into errorDom and
 * returns. After add or update, item-typed properties are checked so their data source is not the
 * InBasket Task type, and a match throws. In Delete mode, purging reads the property row and then
 * drops its database type, constraints, index, foreign key and column, unless the owning type is
 * itself being deleted.
 */
#region Using directives

using System;
using System.Linq;
using System.Xml;
using Aras.VisualBasic.CompilerServices;

#endregion Using directives

namespace Aras.Server.Core
{
    [Serializable]
    public class ItemTypePropertyInfo : ItemTypeInfo
    {
		internal ItemTypePropertyInfo(
			IInnovatorDataSet itemTypeDs,
			IInnovatorDataSet lifecycleAndCanAddDs,
			IInnovatorDataSet morphaeDs)
			: base(itemTypeDs, lifecycleAndCanAddDs, morphaeDs)
		{
        }

        internal override void BeforeAdd(XmlElement item, XmlDocument errorDom, CallContext callContext)
        {
            base.BeforeAdd(item, errorDom, callContext);

			// Convert to lower case.
			string propertyName = XML.GetNodeElement(item, "name");
			// Lowercasing before validation means the check and the stored name never depend on
			// the caller's casing; "Part_Number" is checked and stored as "part_number".
			propertyName = propertyName.ToLower();			

            // Now check over a default set of protected property names only available to methods
            if (!callContext.Utilities.IsPropertyNameValidInternal(propertyName))
            {
                // Errors here fill errorDom instead of throwing, and the early return leaves the
                // item's name in its original casing because the write-back below is skipped.
                string message = callContext.ErrorLookup.Lookup("BeforePropertyAdd_PropNameInvalid", propertyName);
				XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, message);
				return;
			}

			// The lowercased name is written back only after validation has passed.
			XML.SetItemProperty(item, "name", propertyName);

			// The converted type is used twice: for the MD5 restriction and for the default stored
			// length.
			InnovatorDataType dataType = DataTypesConverter.StringToInnDataTypes(XML.GetNodeElement(item, "data_type"));

			if ((dataType == InnovatorDataType.md5_))
			{				
				string keyedNameOrder = XML.GetNodeElement(item, "keyed_name_order");
				// A missing or empty keyed_name_order is accepted, while any value at all is
				// rejected for an MD5 property.
				if (!string.IsNullOrEmpty(keyedNameOrder))
				{
					// "Keyed Name Order" attribute is restricted for the '[MD5]' property type.
					string message = callContext.ErrorLookup.Lookup("Property_FieldRestricted", "Keyed Name Order", propertyName, "MD5");
					XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, message);
					return;
				}
			}

			// This is reached only when every check above passed. A stored_length the caller gave
			// is passed through and left untouched.
			SetPropertyStoredLengthIfNeed(item, dataType, XML.GetNodeElement(item, "stored_length"));
		}
        
        /// <summary>
        /// Only a data_type of "item", matched in any casing, goes through the InBasket Task check;
        /// other types need nothing after add. itemTypeTableName is not used here.
        /// </summary>
        internal override void AfterAdd(XmlElement item, CallContext cco, ref string itemTypeTableName)
        {
            string dataType = XML.GetNodeElement(item, "data_type");

            if (string.Equals(dataType, "item", StringComparison.OrdinalIgnoreCase))
            {
                CheckThatItemPropertyIsNotOfTypeInBasketTask(cco.Cache, cco.ErrorLookup, XML.GetNodeElement(item, "data_source"), XML.GetNodeElement(item, "source_id"));
            }
        }

        /// <summary>
        /// Throws instead of filling an error document, so it aborts the surrounding add or update.
        /// When dataSource equals sourceId under an ordinal compare, the check is skipped.
        /// Otherwise the InBasket Task type is looked up by name in the cache and a dataSource
        /// equal to its id, ignoring case, is rejected. If that type is not cached, nothing is
        /// rejected.
        /// </summary>
        internal static void CheckThatItemPropertyIsNotOfTypeInBasketTask(Cache cache, IErrorLookup errorLookup, string dataSource, string sourceId)
        {
            if (!string.Equals(dataSource, sourceId, StringComparison.Ordinal))
            {
                // TryGet returns null when the type is absent, which the null test below turns
                // into "no match".
                var inBasketTaskTypeInfo = cache.TryGetItemTypeFromCache(CriteriaType.Name, "InBasket Task");
                if (inBasketTaskTypeInfo != null && string.Equals(dataSource, inBasketTaskTypeInfo.Id, StringComparison.OrdinalIgnoreCase))
                {
                    var errorXml = XML.CreateNewXMLDocument();
                    XML.SetErrorMessage(errorXml, FaultCodes.Aras_GeneralServerFault, errorLookup.Lookup("AddItem_Implementation_DamagedDataSource"));
                    throw new InnovatorServerException(errorXml);
                }
            }
        }

        /// <summary>
        /// Re-reads every updated row whose data_type is "item" and applies the same check to each
        /// one. The first offending row throws, so later rows are not checked.
        /// </summary>
        internal override void AfterUpdate(System.Collections.Generic.IEnumerable<string> idsToUpdate, IInnovatorDatabase innovatorDatabase, IErrorLookup errorLookup, Cache cache)
        {
            // The criteria builds the WHERE clause for the ids and its parameters together. The
            // collection created from it therefore already holds what criteria.SqlClause refers
            // to, and @data_type is added beside them.
            var criteria = new ItemCriteria(errorLookup, "id", idsToUpdate.ToArray());
            var dbParams = new InnovatorDBCommandParameterCollection(criteria);
            dbParams.Add("@data_type", InnovatorDataType.string_, "item");

            var strSQL = "\r\nSELECT name, data_source, source_id \r\nFROM   " + innovatorDatabase.GetTableName(Instance_data) +
                "\r\nWHERE  " + criteria.SqlClause +
                "\r\nAND data_type = @data_type ";
            var dsItem = innovatorDatabase.ExecuteSelectCommand(strSQL, dbParams);
            while (!dsItem.Eof)
            {
                CheckThatItemPropertyIsNotOfTypeInBasketTask(cache, errorLookup, Conversions.ToString(dsItem["data_source", null]), Conversions.ToString(dsItem["source_id", null]));
                dsItem.MoveNext();
            }
        }

        /// <summary>
        /// Acts only in Delete mode; other modes change nothing. sourceId is set to the owning
        /// type's id only when the parent is not being deleted, and otherwise keeps the caller's
        /// value.
        /// </summary>
        internal override void PurgeSpecificDependencies(Delete.PurgeItemMode mode, CCProxy ccProxy, string parentId, System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<string>> itemsToDeleteIDs, string id, ref string sourceId)
        {
            // Determine the name of the column/property we're dealing with and the source type
            var innDatabase = ccProxy.InnDatabase;
            if (mode == Delete.PurgeItemMode.Delete)
            {
                // Does the parent get deleted?
                var parentWillBeDeleted = !String.IsNullOrEmpty(parentId) && itemsToDeleteIDs.ContainsKey(parentId);
                var property_TableName = innDatabase.GetTableName("PROPERTY");
                var type_TableName = innDatabase.GetTableName("ITEMTYPE");
                // Reads the property with its owning type's table (INSTANCE_DATA) and, through a
                // subquery, the table of the type it points at (FKTABLE). The null function turns
                // NULL keyed and indexed flags into '0'.
                var sql = "SELECT pt.[NAME]                        AS [NAME], \r\n       pt.[SOURCE_ID]                   AS [SOURCE_ID], \r\n       pt.[DATA_TYPE]                   AS [DATA_TYPE], \r\n       " +
                    innDatabase.sqlNull() + "(pt.[IS_KEYED], '0')       AS [IS_KEYED], \r\n       " +
                    innDatabase.sqlNull() + "(pt.[IS_INDEXED], '0')     AS [IS_INDEXED], \r\n       it.[INSTANCE_DATA]               AS [INSTANCE_DATA], \r\n       (SELECT [INSTANCE_DATA] \r\n        FROM   " +
                    type_TableName + "\r\n        WHERE  [ID] = pt.[DATA_SOURCE]) AS [FKTABLE] \r\nFROM   " +
                    property_TableName + " pt, \r\n       " +
                    type_TableName + " it \r\nWHERE  pt.[ID] = @id \r\n       AND it.[ID] = pt.[SOURCE_ID] ";

                var sqlParam = new InnovatorDBCommandParameterCollection();
                sqlParam.Add("@id", InnovatorDataType.item_, id);

                var dsPurge = innDatabase.ExecuteSelectCommand(sql, sqlParam);
                var dataType = Conversions.ToString(dsPurge["data_type"]);
                // A decimal property's user-defined database type is dropped even when the parent
                // is being deleted. Its name is the prefix plus the property id: id ABC gives
                // DATA_TYPE_ABC.
                if (0 == Operators.CompareString("decimal", dataType, false))
                {
                    var userDefinedDataType = string.Format(System.Globalization.CultureInfo.InvariantCulture, "DATA_TYPE_{0}", id);
                    innDatabase.DropUserDefinedDataType(userDefinedDataType);
                }

                if (!parentWillBeDeleted)
                {
                    var propertyName = Conversions.ToString(dsPurge["name"]);
                    var propertySourceId = Conversions.ToString(dsPurge["source_id"]);
                    // Both flags default to false when the value is missing, so such a column is
                    // treated as neither keyed nor indexed.
                    bool isPropertyKeyed = Conversions.ToBoolean(dsPurge["is_keyed", false]);
                    bool isPropertyIndexed = Conversions.ToBoolean(dsPurge["is_indexed", false]);
                    var relTypeName = Conversions.ToString(dsPurge["instance_data"]);
                    var fkTable = Conversions.ToString(dsPurge["fkTable", ""]);

                    sourceId = propertySourceId;

                    // The id property can never be purged. Throwing here stops the purge before
                    // any column is touched.
                    if (0 == Operators.CompareString(propertyName, "id", false))
                    {
                        XmlDocument errorDom = XML.CreateNewXMLDocument();
                        string errMsg = ccProxy.CCO.ErrorLookup.Lookup("PurgeItemEx2_FailedDeleteProperty");
                        XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, errMsg, "Property with name \"id\" cannot be deleted");
                        throw new InnovatorServerException(errorDom);
                    }

                    // Federated and foreign properties get no column cleanup, and ml_string
                    // properties take the branch below. Every other type has its unique-constraint
                    // entry, index, column constraints and foreign key removed before the column
                    // is dropped, because a database generally refuses to drop a column that these
                    // still reference.
                    if ((dataType != "federated") && (dataType != "foreign") && (dataType != "ml_string"))
                    {
                        //remove all constraints for the corresponding column
                        if (isPropertyKeyed)
                        {
                            DB.RemoveFromUniqueConstraint(innDatabase, propertySourceId, relTypeName, id);
                        }

                        if (isPropertyIndexed)
                        {
                            innDatabase.RemoveIndex(relTypeName, propertyName);
                        }

                        innDatabase.DropColumnConstraints(relTypeName, propertyName);

                        // Only source_id and related_id columns are checked for a named foreign
                        // key.
                        if (0 == Operators.CompareString("source_id", propertyName, false) || 0 == Operators.CompareString("related_id", propertyName, false))
                        {
                            var FKName = innDatabase.GetExistentFKName(relTypeName, propertyName);
                            if (!string.IsNullOrEmpty(FKName))
                            {
                                sql = "ALTER TABLE " + innDatabase.GetTableName(relTypeName) + " DROP CONSTRAINT " + FKName;
                                var undoSql = "";
                                // The undo statement recreates the foreign key against FKTABLE's
                                // id column. It stays empty when the target table is unknown.
                                if (!string.IsNullOrEmpty(fkTable))
                                {
                                    undoSql = " ALTER TABLE " + innDatabase.GetTableName(relTypeName) + " ADD CONSTRAINT " + FKName + " FOREIGN KEY (" + propertyName + ") REFERENCES " + innDatabase.GetTableName(fkTable) + "(id)";
                                }

                                // The drop statement and its undo text are passed together to
                                // ExecuteDDL.
                                innDatabase.ExecuteDDL(sql, ref undoSql);
                            }
                        }
                        //drop the property column itself
                        innDatabase.DropColumn(relTypeName, propertyName);
                    }
                    else if (dataType == "ml_string")
                    {
                        // Each translation of a multilingual property is its own column, so every
                        // translation name gets its constraints and column dropped in turn.
                        // propertyName is overwritten inside the loop and no longer holds the base
                        // name afterwards.
                        var translations = I18NHelper.GetTranslationsList4Property(propertyName, propertySourceId);
                        for (var i = 0; i <= translations.Count - 1; i++)
                        {
                            propertyName = translations[i].Name;

                            //remove all constraints for the corresponding column
                            innDatabase.DropColumnConstraints(relTypeName, propertyName);

                            //drop the property column itself
                            innDatabase.DropColumn(relTypeName, propertyName);
                        }
                    }

                    // The owning type's cached properties are cleared after any column change,
                    // including for federated and foreign properties where no column was touched.
                    ccProxy.CCO.Cache.ClearPropertiesInCache(propertySourceId);
                }
            }
        }

        /// <summary>
        /// Sets a default stored_length only when none is given and the type is a list kind. list_,
        /// filter_list_ and mv_list_ get "256", and color_list_ gets "32". For example, an mv_list_
        /// with an empty length is stored as "256". Other types, and any non-empty length, are left
        /// unchanged.
        /// </summary>
        internal static void SetPropertyStoredLengthIfNeed(XmlElement propertyItem, InnovatorDataType dataType, string storedLength)
        {
            if (string.IsNullOrEmpty(storedLength))
            {
                switch (dataType)
                {
                    case InnovatorDataType.list_:
                    case InnovatorDataType.filter_list_:
                    case InnovatorDataType.color_list_:
                    case InnovatorDataType.mv_list_:
                        {
                            storedLength = "256";
                            // color_list_ first receives the shared 256 default and is then
                            // narrowed to 32 here.
                            if (dataType == InnovatorDataType.color_list_)
                            {
                                storedLength = "32";
                            }

                            XML.SetItemProperty(propertyItem, "stored_length", storedLength);
                        }
                        break;
                }
            }
        }
    }
}	// namespace
