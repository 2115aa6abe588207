/*
 * Prepares and completes the add of relationship type records. Before add, it makes sure
 * relationship_id holds a nested ItemType item being added. A nested item is validated and given
 * an id if it lacks one; an empty field gets a new item filled from the relationship's name;
 * either way the id is registered with the add call, and the source item type's cache entry is
 * then cleared. After add, it reads the stored source and relationship ids back, runs the InBasket
 * Task check on them, points the relationship item type's source_id property at the source type,
 * and adds a hidden source_type property when there is no source type.
 */
#region Using directives

using System;
using System.Xml;
using Aras.VisualBasic.CompilerServices;

#endregion Using directives

namespace Aras.Server.Core
{
    [Serializable]
    public class ItemTypeRelationshipTypeInfo : ItemTypeInfo
    {
		internal ItemTypeRelationshipTypeInfo(
            IInnovatorDataSet itemTypeDs,
            IInnovatorDataSet lifecycleAndCanAddDs,
            IInnovatorDataSet morphaeDs)
			: base(itemTypeDs, lifecycleAndCanAddDs, morphaeDs)
		{
        }

        internal override void BeforeAdd(XmlElement item, XmlDocument errorDom, CallContext callContext)
        {
            base.BeforeAdd(item, errorDom, callContext);

			// relationship - helper item type
			XmlElement relTypeItem = (XmlElement)item.SelectSingleNode("relationship_id/Item");
            // When relationship_id holds a plain id text instead of a nested item, neither branch
            // runs and that ItemType is used as it is.
            if (relTypeItem != null)
			{
				string relTypeItemType = relTypeItem.GetAttribute("type");
				string relTypeItemAction = relTypeItem.GetAttribute("action");

				// The nested item must be of type ItemType with an action matching the add-like
				// pattern. Anything else writes an error and returns before the cache is cleared
				// at the end.
				if (relTypeItemType != "ItemType" || !Constants.SysAddLikeActions.IsMatch(relTypeItemAction))
				{

					// relationship_id has something other than ItemType/add.
					// Src item is corrupted in this case.

					String message = callContext.ErrorLookup.Lookup("BeforeRelationshipTypeAdd_RelTypeCorrupted");
					XML.SetErrorMessage(errorDom, FaultCodes.Aras_GeneralServerFault, message, "ItemType inside relationship_id tag is corrupted");
					return;
				}

				string relTypeId = relTypeItem.GetAttribute("id");

				// A nested item without an id gets a fresh one here, so the id can be registered
				// before the item itself is added.
				if (relTypeId == "")
				{
					relTypeId = callContext.Utilities.NewId();
					relTypeItem.SetAttribute("id", relTypeId);
				}
				// The id is registered with the current add call, whether it came from the caller
				// or was just generated.
				callContext.AddItem.RegisterNewIsRelationshipItemType(relTypeId);
			}
			else if (string.IsNullOrEmpty(XML.GetNodeElement(item, "relationship_id")))
			{
				//relationship_id field is not specified.

				if (relTypeItem == null)
				{
                    // Here relationship_id is empty and relTypeItem is always null, since the
                    // branch above handled a nested item. A new ItemType item is created for it.
                    relTypeItem = callContext.XML.CreateNewItem(callContext.Cache, "ItemType", errorDom);
                    string relTypeId = relTypeItem.GetAttribute("id");

                    callContext.AddItem.RegisterNewIsRelationshipItemType(relTypeId);

                    // The field is emptied first so the new item can be appended as its only
                    // content.
                    XML.SetItemProperty(item, "relationship_id", "");
                    var xnRelTypeItem = item.SelectSingleNode("relationship_id");
                    // ImportNode copies the created item into the request's document. The copy is
                    // reassigned to relTypeItem, so the properties set below land in the request
                    // itself.
                    relTypeItem = (XmlElement)xnRelTypeItem.AppendChild(xnRelTypeItem.OwnerDocument.ImportNode(relTypeItem, true));
                }

				// The helper ItemType takes the relationship's name and is flagged with
				// is_relationship 1, use_src_access 1 and enforce_discovery 0.
				XML.SetItemProperty(relTypeItem, "name", XML.GetNodeElement(item, "name"));
				XML.SetItemProperty(relTypeItem, "is_relationship", "1");
				XML.SetItemProperty(relTypeItem, "use_src_access", "1");
				XML.SetItemProperty(relTypeItem, "enforce_discovery", "0");
			}

            // Clear the cache of the source item type because its relationship types change
            var itemTypeId = XML.GetNodeElement(item, "source_id");
            // This runs for a nested or a plain relationship_id, but not after the corrupted-item
            // return.
            callContext.Cache.ClearCachedItemInternal("ItemType", itemTypeId);
        }

        internal override void AfterAdd(XmlElement item, CallContext cco, ref string itemTypeTableName)
        {
            var dbc = cco.DB;
            var innDatabase = dbc.InnDatabase;
            // The id comes from the added item and is used both to read back the stored row and,
            // at the end, to clear its cached relationship types.
            var relTypeId = cco.XML.GetNotEmptyId(item);

            var sql = "SELECT source_id,relationship_id FROM " + innDatabase.GetTableName("RELATIONSHIPTYPE") + " WHERE id=@id";
            var sqlParam = new InnovatorDBCommandParameterCollection();
            sqlParam.Add("@id", InnovatorDataType.item_, relTypeId);
            var ds = innDatabase.ExecuteSelectCommand(sql, sqlParam);

            var relTypeSourceId = Conversions.ToString(ds["source_id", null]);
            var relTypeRelationshipId = Conversions.ToString(ds["relationship_id", ""]);

            // The source type is passed as the data source and the relationship item type as the
            // source, so the check is skipped when the two ids are equal.
            ItemTypePropertyInfo.CheckThatItemPropertyIsNotOfTypeInBasketTask(cco.Cache, cco.ErrorLookup, relTypeSourceId, relTypeRelationshipId);

            sqlParam = new InnovatorDBCommandParameterCollection();
            // Points the data_source of the relationship item type's source_id property at the
            // source type. When the source is empty, the parameter carries that empty value.
            sql = " UPDATE " + innDatabase.GetTableName("PROPERTY") +
            " SET data_source=@rel_source_id WHERE name=@name AND source_id=@relationship_id";
            sqlParam.Add("@id", InnovatorDataType.item_, relTypeId);
            sqlParam.Add("@name", InnovatorDataType.string_, "source_id");
            sqlParam.Add("@rel_source_id", InnovatorDataType.item_, relTypeSourceId);
            sqlParam.Add("@relationship_id", InnovatorDataType.item_, relTypeRelationshipId);
            innDatabase.ExecuteSQL(sql, sqlParam);
            // The try/finally clears the cached relationship types for the new id even when adding
            // source_type throws.
            try
            {
                if (string.IsNullOrEmpty(relTypeSourceId))
                {
                    //to support source type property 
                    string getQuery = @"<Item type='Property' action='get' select='name' >" +
                    "  <source_id>" + relTypeRelationshipId + "</source_id>" +
                    "  <name>source_type</name>" +
                    "</Item>";
                    var getDom = XML.CreateNewXMLDocument();
                    var errorDom = XML.CreateNewXMLDocument();
                    getDom.LoadXml(getQuery);
                    cco.GetItem.GetItemInternal(getDom, errorDom);
                    // The source_type property is added only when the get reports a fault in
                    // errorDom.
                    if (XML.HasAnyFault(errorDom))
                    {
                        // The new property points at the ItemType type itself, looked up by name
                        // in the cache, and both of its hidden flags are set.
                        var itemTypeId = cco.Cache.GetItemTypeFromCache(CriteriaType.Name, "ItemType").Id;
                        var strAddItem = "<Item type='Property' action='add' doGetItem='0'>" +
                                            "<is_hidden>1</is_hidden>" +
                                            "<is_hidden2>1</is_hidden2>" +
                                            "<name>source_type</name>" +
                                            "<data_type>item</data_type>" +
                                            "<data_source>" + itemTypeId + "</data_source>" +
                                            "<source_id>" + relTypeRelationshipId + "</source_id>" +
                                            "</Item>";
                        var contentForAdd = XML.CreateNewXMLDocument();
                        contentForAdd.LoadXml(strAddItem);
                        var errorDomAdd = XML.CreateNewXMLDocument();
                        cco.AddItem.AddItemImpl(contentForAdd, errorDomAdd);
                        // A failed add throws with the add's own error document.
                        if (XML.HasNonZeroFault(errorDomAdd))
                        {
                            throw new InnovatorServerException(errorDomAdd);
                        }
                    }
                }
            }
            finally
            {
                // Drop the cached relationship types of the new relationship type.
                cco.Cache.ClearRelTypesInternal(relTypeId);
            }
        }
    }
}	// namespace
