/*
 * Creates new items from XML requests. AddItem_Implementation checks the request and builds a
 * parameterized row from the item type's property metadata in GenerateRowInfoForInsert. After the
 * insert it does the follow-up work: keyed name rebuild, schema changes when the new item is a
 * Property, ItemType or RelationshipType, nested relationship adds, lifecycle and permission
 * setup, server events, workflow, the response, cache clearing and history. A relationship item
 * without IsCalledFromAddRelationshipEx set is sent to AddRelationshipEx. That method rebuilds the
 * request and calls AddItem_Implementation again with the flag set, so the row is inserted once.
 * It then patches related_id and the inherited permission columns with UPDATE statements.
 * AddItemImplementationAdditionalInfo carries options between these recursive calls, and the only
 * instance state is the set of ItemType ids registered as new relationship types.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using Aras.VisualBasic.CompilerServices;
using System.Xml;
using Aras.VisualBasic;


namespace Aras.Server.Core
{
    /// <summary>
    /// Public members are the explicit IAddItemProxy implementations and one obsolete ref-parameter
    /// overload. Everything else is internal or private and works through the objects reached via
    /// CCO and the shared XML and database helpers.
    /// </summary>
    public class AddItemProxy:CCProxy, IAddItemProxy
    {
        /// <summary>
        /// The constructor is internal, so only code in the same assembly can create a proxy; the
        /// call context is handed to the base class unchanged.
        /// </summary>
        internal AddItemProxy(CallContext callContext) 
            : base(callContext)
        {}

        /// <summary>
        /// Marker stored in svalue for created_on, modified_on and some pending_date values. The
        /// date branch of GenerateRowInfoForInsert compares against it and substitutes
        /// DateTime.UtcNow instead of parsing, so the marker never reaches the database for a
        /// date-typed property.
        /// </summary>
        private const string ConstSetCurrentDateTime = "__now()";

        /// <summary>
        /// Used as a set keyed by ItemType id, with every value true.
        /// AfterItemTypeWithRelationshipsAdd checks it so the companion RelationshipType is
        /// generated at most once per id for the lifetime of this proxy instance.
        /// </summary>
        private readonly System.Collections.Hashtable _newIsRelationshipItemTypes = new System.Collections.Hashtable();

        #region IAddItemProxy Members

        /// <summary>
        /// Passes null additional info, so AddItem_Implementation creates an empty options object
        /// and the item goes through the default path.
        /// </summary>
        private void IAddItemProxy_AddItem(System.Xml.XmlDocument itemDom, System.Xml.XmlDocument responseDom)
        {
            AddItem(itemDom, null, responseDom);
        }

        /// <summary>
        /// Explicit interface member, callable only through an IAddItemProxy reference; it
        /// delegates to the private forwarder above.
        /// </summary>
        void IAddItemProxy.AddItem(System.Xml.XmlDocument itemDom, XmlDocument responseDom)
        {
            this.IAddItemProxy_AddItem(itemDom,responseDom);
        }

        #region AddItem*

        /// <summary>
        /// Internal entry used by AfterItemTypeWithRelationshipsAdd to add the generated
        /// RelationshipType; it behaves the same as the interface AddItem.
        /// </summary>
        internal void AddItemImpl(System.Xml.XmlDocument itemDom, System.Xml.XmlDocument responseDom) {
            this.AddItem(itemDom, null, responseDom);
        }

        /// <summary>
        /// Per-call options passed down the recursive add calls. Every field starts as null or
        /// false, and AddItem_Implementation substitutes a fresh instance when it receives null, so
        /// readers never see a null options object.
        /// </summary>
        internal class AddItemImplementationAdditionalInfo {
            /// <summary>
            /// When set, DirectAddRelationship skips deriving the parent type name.
            /// GenerateRowInfoForInsert then uses this value as the ItemType name whose table holds
            /// the source item during behavior lookup.
            /// </summary>
            internal string TypeNameOfParentItem;
            /// <summary>
            /// When true, skips the dependent-item check at the start of AddItem_Implementation.
            /// AddRelationshipEx sets it on the options it gives ApplyItem for a related item
            /// nested inside a relationship.
            /// </summary>
            internal bool SafeAddDependent;
            /// <summary>
            /// Stops the redirect to DirectAddRelationship, so the recursive call from
            /// AddRelationshipEx performs the actual insert instead of looping back.
            /// </summary>
            internal bool IsCalledFromAddRelationshipEx;
            /// <summary>
            /// Table that receives new columns when a Property is added as part of a new ItemType.
            /// When empty, AfterPropertyAdd looks the table up from the property's source_id.
            /// </summary>
            internal string TableNameToUseInAfterPropertyAdd;
            /// <summary>
            /// When non-empty, this also bypasses the dependent-item check; this document only
            /// reads it.
            /// </summary>
            internal string SourceItemId;
            /// <summary>
            /// Suppresses ExecuteOnAfterAdd. AddRelationshipEx sets it because it fires onAfterAdd
            /// itself after related_id and permissions are patched.
            /// </summary>
            internal bool SkipOnAfterAdd;

            internal AddItemImplementationAdditionalInfo() {
            }
        }

        /// <summary>
        /// Thin wrapper with no related-item document; callers that need to nest a related item use
        /// the four-argument AddItemEx.
        /// </summary>
        internal void AddItem(System.Xml.XmlDocument inDom, AddItemImplementationAdditionalInfo additionalItemInfo, System.Xml.XmlDocument outDom) {
            AddItem_Implementation(inDom, additionalItemInfo, outDom, null);
        }

        /// <summary>
        /// Builds an options object only when a parent type name is supplied; otherwise null is
        /// passed and defaults are created later. For example, AddLockedItemsIfRequired passes the
        /// locked item's type name here.
        /// </summary>
        internal void AddItemEx(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, string parentTypeName) {
            AddItemImplementationAdditionalInfo addItemInfo = null;
            if (!string.IsNullOrEmpty(parentTypeName)) {
                addItemInfo = new AddItemImplementationAdditionalInfo();
                addItemInfo.TypeNameOfParentItem = parentTypeName;
            }
            this.AddItem_Implementation(inDom, addItemInfo, outDom, null);
        }

        /// <summary>
        /// Explicit interface member that forwards to the internal overload with the same
        /// parameters.
        /// </summary>
        void IAddItemProxy.AddItemEx(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, string parentTypeName)
        {
            this.AddItemEx(inDom, outDom,parentTypeName );
        }

        /// <summary>
        /// Overload used by AddRelationshipEx. relatedItemDom, when given, is inserted under
        /// related_id before onBeforeAdd so handlers can see the nested related item.
        /// </summary>
        internal void AddItemEx(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, AddItemImplementationAdditionalInfo addItemInfo, XmlDocument relatedItemDom)
        {
            this.AddItem_Implementation(inDom, addItemInfo, outDom, relatedItemDom);
        }

        /// <summary>
        /// Steps run in a fixed order. First come the request checks and the onAdd override. Then
        /// relationship routing, the dependent check, onBeforeAdd and BeforeAdd, then the insert.
        /// After the insert come type-specific schema work, nested relationships, lifecycle and
        /// permissions, onAfterAdd, workflow, the response and cache clearing. Errors are either
        /// thrown as InnovatorServerException carrying outDom, or left as a fault in outDom with a
        /// plain return (BeforeAdd and the follow-up get).
        /// </summary>
        private void AddItem_Implementation(
            System.Xml.XmlDocument inDom, 
            AddItemImplementationAdditionalInfo additionalItemInfo,
            System.Xml.XmlDocument outDom,
            XmlDocument relatedItemDom)
        {
            XmlElement item = CCO.XML.GetNotNullRequestItem(inDom); 

            ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(item);
            string addFileMessage = null;
            bool isItemTypeFile = string.Equals(itemTypeInfo.Name, "File", StringComparison.Ordinal);
            // File items can only be added through a vault request; any other caller gets a lookup
            // message written into outDom, which is then thrown.
            if (isItemTypeFile && !VaultServerHelper.IsVaultRequest()) {
                addFileMessage = CCO.ErrorLookup.Lookup("AddItem_Implementation_CantAddFile");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, addFileMessage);
                throw new InnovatorServerException(outDom);
            }
            // A true result means the item type's onAdd handling replaced the built-in add, so
            // nothing below runs and outDom keeps whatever that call wrote.
            if (itemTypeInfo.OnAdd(CCO.ServerEvents, inDom, outDom)) {
                return;
            }
            
            string itemId = item.GetAttribute("id");
            // A missing id is generated and written back onto the request element, so later steps
            // and nested relationships all see the same id. A supplied id goes to IsIdValid, whose
            // result is ignored here.
            if(string.IsNullOrEmpty(itemId)) {
                itemId = CCO.Utilities.NewId();
                item.SetAttribute("id", itemId);
            } else {
                Utilities.IsIdValid(itemId, true);
            }

            // Both conversions run before any property is read, so the flags, the row builder and
            // later classification steps see the converted form.
            ClassStructure.ConvertProperty_ItemType_class_structure_ForCompatibility(item);
            ClassStructure.ConvertClassSpecificProperty(item, "class_path");

            // SetDoGetItemAttribute runs before the flag is read, so the flag reflects whatever it
            // settles on. DatabaseUpgrade items never get the follow-up get, and server events
            // stay on unless serverEvents is exactly "0".
            XML.SetDoGetItemAttribute(CCO.Cache, item);
            bool skipOnAfterAdd = string.Equals(item.GetAttribute("do_skipOnAfterAdd"), "1", StringComparison.Ordinal);
            bool doDoGetItem = XML.GetDoGetItemFlag(item) && !string.Equals("DatabaseUpgrade", itemTypeInfo.Name, StringComparison.Ordinal);
            bool serverEvents = !string.Equals(item.GetAttribute("serverEvents"), "0", StringComparison.Ordinal);
            
            // Instance_data names the table the new row is inserted into.
            string newElementName = itemTypeInfo.Instance_data;

            if (additionalItemInfo == null) {
                additionalItemInfo = new AddItemImplementationAdditionalInfo();
            }
            
            // Relationship items take the relationship route on first entry. That route calls back
            // here with IsCalledFromAddRelationshipEx set, and only then does the insert happen
            // below.
            if (itemTypeInfo.Is_relationship && !additionalItemInfo.IsCalledFromAddRelationshipEx) {
                this.DirectAddRelationship(additionalItemInfo, itemTypeInfo, inDom, outDom);
                return;
            }

            InnovatorDatabase innovatorDatabase = InnDatabase;

            // Despite its name, this holds the SELECT used by the dependent check; it stays null
            // when no relationship type uses this item type.
            string insertScript = null;
            InnovatorDBCommandParameterCollection sqlParameters = new InnovatorDBCommandParameterCollection();

            // Read before onBeforeAdd runs, so the cache clears that use sourceId reflect the
            // request as sent, not any handler changes.
            string sourceId = GetItemProperty(item, "source_id");

            // A type must have a default permission unless it is a relationship that takes access
            // from its source; otherwise the add fails before anything is written.
            if (String.IsNullOrEmpty(itemTypeInfo.Default_permission_id) &&
                !itemTypeInfo.IsRelationshipAndUseSrcAccess) {
                addFileMessage = CCO.ErrorLookup.Lookup("AddItem_Implementation_noDefaultPermission", itemTypeInfo.Name);
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, addFileMessage);
                throw new InnovatorServerException(outDom);
            }

            // A dependent non-relationship item may be added on its own only when some table of a
            // relationship type that uses this item type already holds a row with the same id.
            // SafeAddDependent or a SourceItemId bypasses the check.
            if (!itemTypeInfo.Is_relationship && 
                itemTypeInfo.Is_dependent && 
                !additionalItemInfo.SafeAddDependent && 
                string.IsNullOrEmpty(additionalItemInfo.SourceItemId)) 
            {
                var usedasRelTypesListFromCache = CCO.Cache.GetUsedasRelTypesListFromCache(itemTypeInfo.Id);
                if (usedasRelTypesListFromCache != null && usedasRelTypesListFromCache.Count > 0) {
                    sqlParameters.Add("@id", InnovatorDataType.item_, itemId);

                    // One SELECT per using relationship type, joined with UNION ALL. With tables A
                    // and B the query is "SELECT [ID] FROM A WHERE [ID] = @id UNION ALL SELECT
                    // [ID] FROM B WHERE [ID] = @id".
                    string[] scriptParts = new string[usedasRelTypesListFromCache.Count];
                    for (int i = 0; i <= usedasRelTypesListFromCache.Count - 1; i++) {
                        String relTableName = InnDatabase.GetTableName(usedasRelTypesListFromCache[i].Parent_instance_data);
                        scriptParts[i] = "SELECT [ID] FROM " + relTableName + " WHERE [ID] = @id";
                    }
                    insertScript = string.Join(" UNION ALL ", scriptParts);
                }

                // The check fails when no relationship type uses this type (null script) or when
                // the query returns no row.
                if (string.IsNullOrEmpty(insertScript) || 
                    innovatorDatabase.ExecuteSelectCommand(insertScript, sqlParameters).Eof) {
                    XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault,
                                CCO.ErrorLookup.Lookup("AddItem_Implementation_cantCreateDependent", itemTypeInfo.Name));
                    throw new InnovatorServerException(outDom);
                }
            }

            // Adding a Server Event clears the cached event list for its source and event name
            // before the insert, so later lookups reload it.
            if (string.Equals(itemTypeInfo.Name, "Server Event", StringComparison.Ordinal))
            {
                CCO.Cache.ClearServerEventsCache(sourceId, GetItemProperty(item, "server_event"));
            }

            // related_id arrives as an attribute when AddRelationshipEx rebuilt the request. It is
            // also passed to onAfterAdd at the end.
            var relatedId = item.GetAttribute("related_id");

            if (itemTypeInfo.Is_relationship)
            {
                // The parent item's cache entry is dropped for any relationship except
                // RelationshipType.
                if (!string.Equals(itemTypeInfo.Name, "RelationshipType", StringComparison.Ordinal))
                {
                    CCO.Cache.ClearCacheByID("ClearCacheofParent", sourceId);
                }

                // A nested related item document is placed under related_id; otherwise a valid
                // attribute id becomes a related_id property. Either way onBeforeAdd handlers can
                // read the related item.
                if (relatedItemDom != null) {
                    var relatedIdNode = XML.AppendNewElementIfNotExist(item, "related_id");
                    relatedIdNode.AppendChild(inDom.ImportNode(relatedItemDom.DocumentElement.CloneNode(true), true));
                } else if (!string.IsNullOrEmpty(relatedId) && Utilities.IsIdValid(relatedId, true)) {
                    XML.SetItemProperty(item, "related_id", relatedId);
                }
            }

            // The request document is the event key with no extra data; handlers can change the
            // item, and every later step reads the same element.
            var eventData = new Dictionary<XmlDocument,object>();
            eventData.Add(inDom,null);
            CCO.ServerEvents.Execute(itemTypeInfo, "onBeforeAdd", EventSpecificData.None, eventData, true);

            // related_id is removed again after the handlers run, so the row builder finds no
            // value. For an empty item-typed value that gives DBNull, and AddRelationshipEx sets
            // the real value afterwards with an UPDATE.
            if (itemTypeInfo.Is_relationship)
            {
                XML.RemoveItemProperty(item, "related_id");
            }

            // The requested permission is set aside so the row builder falls back to the type or
            // lifecycle default. The saved value is applied after the insert through
            // SetNewItemPermission, which first checks can_change_access.
            string permissionId = GetItemProperty(item, "permission_id");
            XML.RemoveItemProperty(item, "permission_id");

            // A BeforeAdd fault is copied into outDom and the method returns without throwing. The
            // same document is reused later to build the follow-up get request.
            XmlDocument onBeforeAddResult = this.CreateXMLDocument();
            itemTypeInfo.BeforeAdd(item, onBeforeAddResult, CCO);
            if (XML.HasAnyFault(onBeforeAddResult))
            {
                XML.CopyXmlDocument(outDom, onBeforeAddResult);
                return;
            }

            PropertiesList itemTypeProperies = itemTypeInfo.GetProperties(CCO.Cache);
            ClassStructure.ClearPropsWithWrongClassPath(item, itemTypeProperies, itemTypeInfo.ClassStructure);
            // Properties whose class path does not match are cleared before the row is built, so
            // they are not stored.
            InnovatorDBCommandParameterCollection sqlCommandParams = GenerateRowInfoForInsert(itemTypeInfo, item, itemId, ref additionalItemInfo);

            // The ExceptionNormalizer is handed to the insert; a primary key violation is turned
            // into a lookup message with the database text as detail and then thrown.
            try {
                var exceptionNormalizer = new ExceptionNormalizer(itemId, itemTypeInfo, CCO, item);
                innovatorDatabase.InsertOneRowParametrized(newElementName, sqlCommandParams, exceptionNormalizer);
            } catch (DBPrimaryKeyConstraintViolationException ex) {
                addFileMessage = CCO.ErrorLookup.Lookup("AddItem_Implementation_primaryKeyViolation", itemTypeInfo.Name);
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, addFileMessage, ex.Message);
                throw new InnovatorServerException(outDom);
            }
            
            // The row was inserted with keyed_name equal to the item id, so a real keyed name is
            // rebuilt here when the type requires one.
            if (Utilities.IsRebuildKeyedNameRequired(CCO.Cache, itemTypeInfo))
            {
                CCO.Utilities.RebuildKeyedName(CCO.Cache, innovatorDatabase, itemTypeInfo, new string[] { itemId } );
            }

            // AfterAdd may fill tableName. It is then passed to nested relationship adds (new
            // Property columns) and to the ItemType post-processing (drop and constraint).
            string tableName = null;
            itemTypeInfo.AfterAdd(item, CCO, ref tableName);
            if (XML.HasAnyFault(onBeforeAddResult)) {
                XML.CopyXmlDocument(outDom, onBeforeAddResult);
                return;
            }

            // A new Property gets its database column only when it is neither federated nor
            // foreign, since those kinds have no stored column.
            if(string.Equals(itemTypeInfo.Name, "Property", StringComparison.Ordinal)) {
                string dataType = GetItemProperty(item, "data_type");
                if(!string.Equals(dataType, "federated", StringComparison.Ordinal)
                    && !string.Equals(dataType, "foreign", StringComparison.Ordinal)) {
                    AfterPropertyAdd(item, additionalItemInfo);
                }
            }
            else if(string.Equals(itemTypeInfo.Name, "Permission", StringComparison.Ordinal)) {
                // A Permission marked is_private = "1" (ordinal, case-sensitive comparison) is
                // given the permission named "Private Permission", but only when that lookup
                // returns an id.
                if (string.Compare(GetItemProperty(item, "is_private"), "1", false) == 0) {
                    XmlDocument itemByCriteria = CCO.GetItem.GetItemByCriteria(
                        "Permission", CriteriaType.Name, "Private Permission", "id");
                    // The XPath reads Result/Item/id under Envelope and Body, whether or not those
                    // elements are in the SOAP envelope namespace.
                    string privatePermissionId = CCO.XML.GetItemProperty(itemByCriteria, "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item/id");

                    if (!string.IsNullOrEmpty(privatePermissionId)) {
                        CCO.Permissions.UpdateItemsPermission(itemTypeInfo, new string[]{itemId}, privatePermissionId);
                    }
                }
            }

            // Each relationship type of this item type is registered with the transaction for a
            // later check against the new item id.
            RelTypesList relTypesList = CCO.Cache.GetRelTypesListFromCache(itemTypeInfo.Id, true);
            for (int i = 0; i <= relTypesList.Count - 1; i++) {
                CCO.Transaction.TransactionAddRelToCheckIfNeed(relTypesList[i], ref itemId);
            }

            // Nested relationships are added only after the parent row exists, because each child
            // gets this item's id as source_id.
            AddItemRelationships(item, itemTypeInfo.Name, tableName);

            // Schema follow-up for new metadata: an ItemType may need its companion
            // RelationshipType and constraints, and a RelationshipType needs foreign keys on its
            // table.
            if (string.Equals(itemTypeInfo.Name, "ItemType", StringComparison.Ordinal)) {
                AfterItemTypeWithRelationshipsAdd(item, tableName);
            } else if (string.Equals(itemTypeInfo.Name, "RelationshipType", StringComparison.Ordinal)) {
                AfterRelationshipTypeWithRelationshipsAdd(item, innovatorDatabase, this.CCO.Cache, CCO.ErrorLookup);
            }



            // Classification is converted and validated again after the relationship adds. The
            // result picks the default lifecycle map, and HasCanAdd runs again for that
            // classification.
            ClassStructure.ConvertClassSpecificProperty(item, "form_classification");
            ClassStructure.ConvertClassSpecificProperty(item, "classification");
            string validatedClassification = itemTypeInfo.ValidateClassification(CCO, item);
            itemTypeInfo.HasCanAdd(CCO.ErrorLookup, CCO.GetItem, item, validatedClassification, true);
            LCMapInfo defaultMap = itemTypeInfo.GetDefaultLcMap(CCO.Cache, validatedClassification);

            // With a lifecycle map, the default permission is applied first and then the start
            // state is set. The saved request permission is applied after both, so it overrides
            // them.
            if(defaultMap != null)  {
                SetNewItemPermission(itemTypeInfo, itemId, itemTypeInfo.Default_permission_id);
                SetLcState(itemTypeInfo, itemId, defaultMap.StartStateID);
            }
            if(permissionId != null) {
                SetNewItemPermission(itemTypeInfo, itemId, permissionId);
            }

            // Either the caller's option or the request's do_skipOnAfterAdd = "1" suppresses
            // onAfterAdd.
            if (!(additionalItemInfo.SkipOnAfterAdd || skipOnAfterAdd)) {
                ExecuteOnAfterAdd(itemTypeInfo, itemId, relatedId);
            }

            CCO.Workflow.InstantiateWorkflowIfRequired(itemTypeInfo, itemId);

            // The follow-up get uses the item type, the id and the serverEvents flag. A fault from
            // it leaves outDom as the response with a non-zero code and returns early, which skips
            // the lock record, cache clearing and history.
            if (doDoGetItem)
            {
                onBeforeAddResult.LoadXml("<Item type='" + itemTypeInfo.Name + "' id='" + itemId + "'  serverEvents='" + (serverEvents ? "1" : Conversions.ToString("0")) + "'/>");
                CCO.GetItem.GetItemInternal(onBeforeAddResult, outDom);
                if (XML.HasAnyFault(outDom))
                {
                    if (XML.HasZeroFault(outDom)) {
                        XML.SetFaultCode(outDom, FaultCodes.Aras_GeneralServerFault);
                    }

                    return;
                }
            }
            else
            {
                // Without doGetItem the response only holds the type name and id.
                XML.InitNotDoGetItemResponse(outDom, itemTypeInfo.Name, itemId);
            }

            AddLockedItemsIfRequired(itemTypeInfo, itemId);
            if (string.Equals(itemTypeInfo.Name, "Allowed Permission", StringComparison.Ordinal)) {
                CCO.Cache.ClearCachedItemInternal("ItemType", sourceId);
            }
            // Cached dates for this item type are cleared on every successful add. The
            // type-specific checks below drop further cache entries by fixed ids.
            CCO.Cache.ClearCachedItemDates(itemTypeInfo.Name);
            if(string.Equals(itemTypeInfo.Name, "Variable", StringComparison.Ordinal)) {
                CCO.Cache.ClearCachedItemInternal("Variable", "679A68AF3B5C404FB5991EC619689ABC");
            }
            if (string.Equals(itemTypeInfo.Name, "Locale", StringComparison.Ordinal)) {
                CCO.Cache.ClearCacheByID("Clear GetLocalesListFromCache", LocalesList.LocalesListFromCacheId);
            }
            if (string.Equals(itemTypeInfo.Name, "Language", StringComparison.Ordinal)) {
                CCO.Cache.ClearCacheByID("Clear GetLanguagesFromCache", "E1D3E4EDDF954A9880136036745D2676");
            }
            if (string.Equals(itemTypeInfo.Name, "Language", StringComparison.Ordinal)) {
                CCO.Cache.ClearCacheByID("Clear GetLanguagesFromCache", LanguagesList.LanguagesListFromCacheId);
            }

            if (string.Equals(itemTypeInfo.Name, "SystemEvent", StringComparison.Ordinal) ||
                string.Equals(itemTypeInfo.Name, "SystemEventHandler", StringComparison.Ordinal)) {
                CCO.Cache.ClearCacheByID("Clear GetLanguagesFromCache", Aras.Server.Core.MetaDataInfo.ServerEventsList.EventListFromCacheId);
            }
            // History gets both the before and the after notification, with the row already
            // written.
            CCO.History.BeforeAction(HistorableActions.Add, itemTypeInfo, itemId);
            CCO.History.AfterAction(HistorableActions.Add, itemTypeInfo, itemId);
        }

        /// <summary>
        /// Builds a minimal Item document with only type and id. That document is the event key,
        /// and the event data carries a one-element id array plus the related id.
        /// </summary>
        private void ExecuteOnAfterAdd(ItemTypeInfo itemTypeInfo, string itemId, string relatedItemId)
        {
            XmlDocument onAfterAddResult = XML.CreateNewXMLDocument();
            XmlDocument addedItemDom = onAfterAddResult;
            addedItemDom.LoadXml("<Item type='" + itemTypeInfo.Name + "' id='" + itemId + "' />");
            var eventData = new Dictionary<XmlDocument, object>();
            var eventSpecificData = new OnAfterAddEventArgs(itemTypeInfo.Id, itemId, new []{itemId}, relatedItemId);
            eventData.Add(onAfterAddResult, eventSpecificData);
            CCO.ServerEvents.Execute(itemTypeInfo, "onAfterAdd", EventSpecificData.OnAfterAdd, eventData, true);
        }

        /// <summary>
        /// Applies only to types whose locks are released at logout. The stored locked_by_id is
        /// read back, and a lock held by the current user is recorded as a LockedItems item whose
        /// related_id is the user.
        /// </summary>
        private void AddLockedItemsIfRequired(ItemTypeInfo itemTypeInfo, string itemId)
        {
            if (itemTypeInfo.Unlock_on_logout)
            {
                InnovatorDataSet itemInfo = DB.GetItemInfoFromDatabase(InnDatabase, 
                    CCO.ErrorLookup, 
                    itemTypeInfo, 
                    new[]{"locked_by_id"}, 
                    new ItemCriteria(CCO.ErrorLookup, "id", new[] { itemId }));

                string userId = CCO.Variables.GetUserID();
                bool userItemIsLocked = string.Equals(userId, Conversions.ToString(itemInfo["locked_by_id", null]), StringComparison.Ordinal);
                if (userItemIsLocked)
                {
                    XmlDocument dom = XML.CreateNewXMLDocument();
                    XmlDocument lockedItemsDom = XML.CreateNewXMLDocument();
                    lockedItemsDom.LoadXml("<Item type='LockedItems' action='add' doGetItem='0'><source_id>" + itemId + "</source_id><source_type>" + itemTypeInfo.Id + "</source_type><related_id>" + userId + "</related_id></Item>");
                    // Passing the locked item's type name lets the relationship route skip
                    // deriving the parent name; any fault in the nested response is thrown.
                    AddItemEx(lockedItemsDom, dom, itemTypeInfo.Name);
                    if (XML.HasAnyFault(dom))
                    {
                        throw new InnovatorServerException(dom);
                    }
                }
            }
        }

        /// <summary>
        /// Adds every child under Relationships whose action is add, create or merge, one at a time
        /// through AddRelationshipEx with permission checks off. A child that returns a non-zero
        /// fault stops the loop with an exception.
        /// </summary>
        private void AddItemRelationships(XmlElement item, string parentName, string tableName) {
            XmlDocument relationshipDom = XML.CreateNewXMLDocument();
            XmlNode relationships = item.SelectSingleNode("Relationships");
            string ownerItemId = item.GetAttribute("id");
            XmlDocument dom = XML.CreateNewXMLDocument();
            if(relationships != null) {
                string script = null;
                InnovatorDBCommandParameterCollection nonUpdateScriptParameters = 
                    new InnovatorDBCommandParameterCollection();
                InnovatorDatabase innovatorDb = InnDatabase;
                InnovatorDataSet innovatordataset = null;
                // Running sort order per relationship type name, so children without sort_order
                // get increasing values within one request.
                Dictionary<string, int> maxSortOrderDictionary = new Dictionary<string, int>();
                XmlNodeList children = relationships.SelectNodes("./*[@action='add' or @action='create' or @action='merge']");
                foreach (XmlElement child in children) {
                    string nodeAction = child.GetAttribute("action");

                    #region Skiping an Item with action="create" or action="merge" if such an Item already exists.
                    // For create and merge, a child whose id already exists in its table is
                    // skipped rather than added again.
                    if (string.Equals(nodeAction, "create", StringComparison.Ordinal) || 
                        string.Equals(nodeAction, "merge", StringComparison.Ordinal)) {
                        ItemTypeInfo itemTypeinfo = CCO.Cache.GetItemTypeFromCache(child);
                        script = "SELECT id " + 
                                "\r\nFROM   " + InnDatabase.GetTableName(itemTypeinfo) + "\r\n" +
                                "WHERE  id = @id ";
                        // The parameter collection is shared across iterations, so it is cleared
                        // before each lookup.
                        nonUpdateScriptParameters.Clear();
                        nonUpdateScriptParameters.Add("@id", InnovatorDataType.item_, child.GetAttribute("id"));
                        innovatordataset = innovatorDb.ExecuteSelectCommand(script, nonUpdateScriptParameters); 

                        if (!innovatordataset.Eof) {
                            continue;
                        }
                    }
                    #endregion Skiping an Item with action="create" or action="merge" if such an Item already exists.

                    RelationshipTypeInfo parentRelationship = GetRelationshipTypeInfo(child);
                    string sortOrderProperty = GetItemProperty(child, "sort_order");
                    // With no sort_order, the first such child gets the GetMaxSortOrder value for
                    // the owner, and each later one gets GetNextSortOrder of the previous.
                    // Explicit values only raise the running value: after a child with 300, the
                    // next unnumbered one gets GetNextSortOrder(300).
                    if (string.IsNullOrEmpty(sortOrderProperty)) {
                        if (maxSortOrderDictionary.ContainsKey(parentRelationship.Name)) {
                            maxSortOrderDictionary[parentRelationship.Name] = 
                                CCO.ItemMethods.GetNextSortOrder(maxSortOrderDictionary[parentRelationship.Name]);
                        }else{
                            int maxSortOrder = CCO.ItemMethods.GetMaxSortOrder(innovatorDb.GetTableName(parentRelationship), ownerItemId);
                            maxSortOrderDictionary.Add(parentRelationship.Name, maxSortOrder);
                        }
                        XML.SetItemProperty(child, "sort_order", Conversions.ToString(maxSortOrderDictionary[parentRelationship.Name]));
                    } else if(maxSortOrderDictionary.ContainsKey(parentRelationship.Name)){
                        if(Conversions.ToInteger(sortOrderProperty) > maxSortOrderDictionary[parentRelationship.Name]) {
                            maxSortOrderDictionary[parentRelationship.Name] = Conversions.ToInteger(sortOrderProperty);
                        }
                    } else {
                        maxSortOrderDictionary.Add(parentRelationship.Name, Conversions.ToInteger(sortOrderProperty));
                    }
                    // source_id is forced to the owner's id, whatever the request held.
                    XML.SetItemProperty(child, "source_id", ownerItemId);
                    // The document is emptied and refilled for each child, so each
                    // AddRelationshipEx call sees exactly one item. tableName is passed through
                    // for Property children of a new ItemType.
                    relationshipDom.RemoveAll();
                    relationshipDom.AppendChild(relationshipDom.ImportNode(child, true));
                    AddRelationshipEx(relationshipDom, dom, false, parentName, tableName);

                    if (XML.HasNonZeroFault(dom)) {
                        throw new InnovatorServerException(dom);
                    }
                }
            }
        }

        /// <summary>
        /// Works out the parent type name when the caller did not supply one, then runs the
        /// relationship add with permission checks on.
        /// </summary>
        private void DirectAddRelationship(AddItemImplementationAdditionalInfo addItemInfo, ItemTypeInfo ct, System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom)
        {
            XmlElement item = CCO.XML.GetNotNullRequestItem(inDom);

            string parentTypeName = addItemInfo.TypeNameOfParentItem;
            if (string.IsNullOrEmpty(parentTypeName))
            {
                bool sourceIdIsNull = XML.IsItemPropertyNullInternal(item, "source_id");
                string sourceId = CCO.XML.GetRelId(item, "source_id");

                // For a RelationshipType, the parent comes from the ItemType whose id is in
                // source_id. If that lookup finds nothing the name stays empty, and
                // AddRelationshipEx falls back to the source item type.
                if (string.Equals(ct.Name, "RelationshipType", StringComparison.Ordinal))
                {
                    if (!string.IsNullOrEmpty(sourceId) && !sourceIdIsNull)
                    {
                        ItemTypeInfo perhapsItemTypeInfo = CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Id, sourceId);
                        if (perhapsItemTypeInfo != null)
                            parentTypeName = perhapsItemTypeInfo.Name;
                    }
                }
                else
                {
                    // For any other relationship, the parent type name comes from the relationship
                    // type record found through this item type's id.
                    RelationshipTypeInfo relationshipTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.RelatedItemType, ct.Id);
                    parentTypeName = relationshipTypeInfo.Parent_itemtype_name;
                }
            }

            this.AddRelationshipEx(inDom, outDom, true, parentTypeName, null);
        }

        //returns an instance of RelationshipTypeInfo associated with a relatinoship
        private RelationshipTypeInfo GetRelationshipTypeInfo(XmlNode relationship) {
            // The node is copied into its own document so GetNotNullRequestItem can read it. The
            // type found is then used as the parent-name key for the relationship type lookup.
            var out_dma = XML.CreateNewXMLDocument();

            out_dma.AppendChild(out_dma.ImportNode(relationship, true));
            XmlElement relType = CCO.XML.GetNotNullRequestItem(out_dma);

            ItemTypeInfo ti = CCO.Cache.GetItemTypeFromCache(relType);
            return CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ByParentName, ti.Name);
        }

        /// <summary>
        /// Only the start state id is supplied. LeaveNewVersionValueAsIs keeps the new_version
        /// value written at insert.
        /// </summary>
        private void SetLcState(ItemTypeInfo ct, string itemId, string startStateId) {
            SetItemStateInstructions ins = new SetItemStateInstructions();
            ins.LeaveNewVersionValueAsIs = true;
            
            CCO.LifeCycle.SetItemState(ct, new string[]{itemId}, null, startStateId, ins);
        }

        /// <summary>
        /// Nothing happens for an empty permission or when the stored one already matches
        /// (case-sensitive). Otherwise the caller must hold can_change_access on the new item
        /// before the update.
        /// </summary>
        private void SetNewItemPermission(ItemTypeInfo ct, string itemId, string permissionToSet) {
            if(!string.IsNullOrEmpty(permissionToSet)) {
                if(string.Compare(CCO.Permissions.GetItemPermissionId(ct, itemId), permissionToSet, false) != 0) {
                    CCO.Permissions.CheckPermissions(ct, new string[] {itemId}, PermissionType.can_change_access);
                    CCO.Permissions.UpdateItemsPermission(ct, new string[]{itemId}, permissionToSet);
                }
            }
        }

        /// <summary>
        /// An explicit default always wins. Without one, a sequence gets the placeholder "Server
        /// Assigned" (the sequence branch later replaces it), a list gets an empty string, and
        /// every other type gets null.
        /// </summary>
        private static string GetDefaultValueForProperty(PropertyInfo propInfo){
            string defaultValue = null;
            if(!string.IsNullOrEmpty(propInfo.Default_value)) {
                defaultValue = propInfo.Default_value;
            } else {
                switch(propInfo.Data_type) {
                    case InnovatorDataType.sequence_:
                        defaultValue = "Server Assigned";
                        break;
                    case InnovatorDataType.list_:
                        defaultValue = "";
                        break;
                }
            }
            return defaultValue;
        }

        /// <summary>
        /// Returns the id of the current generation sharing the given item's CONFIG_ID. For
        /// example, an id from generation 1 whose current generation has id Y returns Y.
        /// Non-versionable types, or no matching row, return the input id.
        /// </summary>
        internal string GetIsCurrentItemId(ItemTypeInfo itemTypeInfo, string itemId){
            string itemIdOfCurrentVersion = itemId;
            if(itemTypeInfo.Is_versionable) {
                string tableName = InnDatabase.GetTableName(itemTypeInfo);
                string selectCommandForIsCurrentVersion =
                            "\r\nSELECT T2.[ID] " +
                            "\r\nFROM   " + tableName + " T1 " +
                            "\r\n       INNER JOIN " + tableName + " T2 " +
                            "\r\n         ON T1.[CONFIG_ID] = T2.[CONFIG_ID] " +
                            "\r\n            AND T2.[IS_CURRENT] = @is_current " +
                            "\r\nWHERE  T1.[ID] = @id ";
                var innovatorDBCommandParameters = new InnovatorDBCommandParameterCollection();
                innovatorDBCommandParameters.Add("@id", InnovatorDataType.item_, itemId);
                innovatorDBCommandParameters.Add("@is_current", InnovatorDataType.boolean_, "1");
                InnovatorDataSet itemIdOfIsCurrentVersion = InnDatabase.ExecuteSelectCommand(selectCommandForIsCurrentVersion, innovatorDBCommandParameters);
                if (!itemIdOfIsCurrentVersion.Eof) {
                    itemIdOfCurrentVersion = Conversions.ToString(itemIdOfIsCurrentVersion["id"]);
                }
            }
            return itemIdOfCurrentVersion;
        }

        /// <summary>
        /// Turns the request element into one parameter per stored property, named "@" plus the
        /// property name. Special values are filled in: id-like columns, audit columns, state,
        /// generation, permission, sequences and behavior. Typed values are parsed with the
        /// invariant culture, and bad values raise property-specific exceptions.
        /// </summary>
        [SuppressMessage("Microsoft.Performance", "CA1809:AvoidExcessiveLocals")]
        private InnovatorDBCommandParameterCollection GenerateRowInfoForInsert(
            ItemTypeInfo itemType, 
            XmlElement item, 
            string itemId,
            ref AddItemImplementationAdditionalInfo additionalItemInfo 
        ) {
            
            var properties = itemType.GetProperties(CCO.Cache);
            IInnovatorDatabase innovatorDatabase = CCO.DB.InnDatabase;
            var nonUpdateScriptParameters = new InnovatorDBCommandParameterCollection();
            InnovatorDBCommandParameterCollection innovatorDBCommandParameters = new InnovatorDBCommandParameterCollection();
            // Classification validation and HasCanAdd run here before any value is built. The
            // default lifecycle map is kept as a permission fallback.
            var classification = itemType.ValidateClassification(CCO, item);
            itemType.HasCanAdd(CCO.ErrorLookup, CCO.GetItem, item, classification, true);
            LCMapInfo defaultMap = itemType.GetDefaultLcMap(CCO.Cache, classification);
            ClassStructure.ClearPropsWithWrongClassPath(item, properties, itemType.ClassStructure);

            // classPath takes TypeNameOfParentItem when one is given. The behavior branch below
            // uses it as the ItemType name for the source item's table.
            String classPath = "";
            if (additionalItemInfo == null) {
                additionalItemInfo = new AddItemImplementationAdditionalInfo();
            } else if(!string.IsNullOrEmpty(additionalItemInfo.TypeNameOfParentItem)){
                classPath = additionalItemInfo.TypeNameOfParentItem;
            }
            
            string itemSourceId = GetItemProperty(item, "source_id");

            ItemTypeInfo itemSources = null;

            // First pass: multilingual values are moved into their translation property nodes, so
            // the main loop finds them there. The ml_string property itself is skipped.
            for (int pos = 0; pos <= properties.Count - 1; pos++)
            {
                PropertyInfo propInfo = properties[pos];
                if (propInfo.Data_type == InnovatorDataType.ml_string_)
                {
                    I18NHelper.MoveMLPropNdToRequiredTranslationPropNd(item, propInfo.Name, properties);
                }
            }

            // Used only to carry the error message of exceptions thrown from this loop.
            var doc = XML.CreateNewXMLDocument();
            for (int i = 0; i <= properties.Count - 1; i += 1)
            {
                PropertyInfo propInfo = properties[i];
                InnovatorDataType iDataType = propInfo.Data_type;
                string propName = propInfo.Name;
                string xpath = propInfo.Xpath;

                // Federated, foreign and ml_string properties have no value in this row.
                if (iDataType == InnovatorDataType.federated_ ||
                    iDataType == InnovatorDataType.foreign_ ||
                    iDataType == InnovatorDataType.ml_string_
                    )
                {
                    continue;
                }

                int nvalue = 0;
                double dblvalue = 0.0;
                decimal decvalue = 0.0M;
                string svalue = null;
                bool isSet = false;
                bool isCalendar = false;
                bool isInteger = false;
                bool isFloat = false;
                bool isDecimal = false;
                DateTime datevalue = new DateTime();
                // If GetNodeIfExists reports isSet, value reading is skipped. Any property still
                // flagged isSet at the end is written as DBNull (or, for voting_weight, its
                // default).
                XmlNode expectedsingleNode = XML.GetNodeIfExists(item, xpath, ref isSet);

                if (!isSet) {
                    // get the value
                    if (expectedsingleNode != null) {
                        if (iDataType == InnovatorDataType.item_) {
                            svalue = CCO.XML.GetRelId(item, propName);
                        } else {
                            svalue = GetItemProperty(item, xpath);
                        }
                    }

                    // A missing value falls back to the metadata default.
                    if(svalue == null) {
                        svalue = GetDefaultValueForProperty(propInfo);
                    } 
                }

                // An empty behavior on a relationship type's item is allowed only when the
                // relationship type record has a behavior of its own.
                if (iDataType == InnovatorDataType.list_ && 
                    string.Equals(propName, "behavior", StringComparison.Ordinal) && 
                    itemType.Is_relationship && 
                    string.IsNullOrEmpty(svalue))
                {
                    RelationshipTypeInfo relTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ByParentName, itemType.Name);
                    if (string.IsNullOrEmpty(relTypeInfo.Behavior)) 
                    {
                        XML.SetErrorMessage(doc, FaultCodes.Aras_GeneralServerFault,
                            CCO.ErrorLookup.Lookup("AddItem_Implementation_BehaviorRequiredForRelType", itemType.Name));
                        throw new InnovatorServerException(doc);
                    }
                }
                // id, config_id and keyed_name all start as the new item id; keyed_name is rebuilt
                // after the insert when required.
                if (string.Equals("id", propName, StringComparison.Ordinal) ||
                    string.Equals(propName, "config_id", StringComparison.Ordinal) ||
                    string.Equals(propName, "keyed_name", StringComparison.Ordinal)) {
                        svalue = itemId;
                } else if(string.Equals("permission_id", propName, StringComparison.Ordinal) && 
                    !string.IsNullOrEmpty(svalue)) {
                } else if(string.Equals("permission_id", propName, StringComparison.Ordinal) &&
                    string.IsNullOrEmpty(svalue)) {
                    // An empty permission first takes the type default, then the start state's
                    // permission from the default lifecycle map. If both are empty the add fails.
                    svalue = itemType.Default_permission_id;
                    if(string.IsNullOrEmpty(svalue) && defaultMap != null && !string.IsNullOrEmpty(defaultMap.StartStateID)) {
                        LCSInfo defaultLcsInfo = CCO.Cache.GetLCSFromCache_New(defaultMap.StartStateID);
                        if(defaultLcsInfo != null && !string.IsNullOrEmpty(defaultLcsInfo.State_permission_id)) {
                            svalue = defaultLcsInfo.State_permission_id;
                        }
                    }
                    if(string.IsNullOrEmpty(svalue)) {
                        XML.SetErrorMessage(doc, FaultCodes.Aras_GeneralServerFault,
                            CCO.ErrorLookup.Lookup("AddItem_Implementation_noDefaultPermission", itemType.Name));
                        throw new InnovatorServerException(doc);
                    }
                }
                else if (string.Equals(propName, "created_on", StringComparison.Ordinal) ||
                         string.Equals(propName, "modified_on", StringComparison.Ordinal))
                {
                    svalue = ConstSetCurrentDateTime;
                } else if(string.Equals(propName, "locked_by_id", StringComparison.Ordinal) && 
                    svalue != null && 
                    !string.IsNullOrEmpty(svalue.Trim())) {
                    svalue = CCO.Variables.GetUserID();
                } else if(string.Equals(propName, "modified_by_id", StringComparison.Ordinal) ||
                    string.Equals(propName, "created_by_id", StringComparison.Ordinal)) {
                    svalue = CCO.Variables.GetUserID();
                } else if(string.Equals(propName, "pending_date", StringComparison.Ordinal) &&
                         (string.Equals(itemType.Name, "Workflow Process", StringComparison.Ordinal) ||
                          string.Equals(itemType.Name, "Activity", StringComparison.Ordinal))) {
                    svalue = ConstSetCurrentDateTime;
                } else if(string.Equals(propName, "current_state", StringComparison.Ordinal) ||
                    string.Equals(propName, "state", StringComparison.Ordinal)) {
                        svalue = null;
                        isSet = true;
                } else if (string.Equals(propName, "generation", StringComparison.Ordinal)) {
                        svalue = "1";
                } else if (string.Equals(propName, "sort_order", StringComparison.Ordinal)) {
                    if (string.IsNullOrEmpty(svalue)) {
                        svalue = "128";
                    }
                } else if (string.Equals(propName, "major_rev", StringComparison.Ordinal)) {
                    svalue = CCO.Utilities.ValidateRevision(itemType, svalue);
                } else if (string.Equals(propName, "is_current", StringComparison.Ordinal)) {
                    svalue = "1";
                }

                // An empty value for these types becomes DBNull. This check comes first, so an
                // empty date never reaches the date parser.
                if (string.IsNullOrEmpty(svalue) && 
                    (iDataType == InnovatorDataType.color_list_ || 
                     iDataType == InnovatorDataType.date_ || 
                     iDataType == InnovatorDataType.decimal_ || 
                     iDataType == InnovatorDataType.filter_list_ || 
                     iDataType == InnovatorDataType.float_ || 
                     iDataType == InnovatorDataType.image_ || 
                     iDataType == InnovatorDataType.integer_ || 
                     iDataType == InnovatorDataType.item_ ||
                     iDataType == InnovatorDataType.md5_)) {
                        svalue = null;
                        isSet = true;
                } else if (iDataType == InnovatorDataType.boolean_) {
                    // new_version comes from the item type. Other booleans become "0" when empty
                    // and "1" for anything except exactly "0", so "true" stores "1".
                    if (string.Equals("new_version", propName, StringComparison.Ordinal)) {
                        svalue = itemType.GetNewVersionValueForNewItem(item, CCO.XML).ToString();
                    } else {
                        if (string.IsNullOrEmpty(svalue)) {
                            svalue = "0";
                        } else if (string.Compare(svalue, "0", false) != 0) {
                            svalue = "1";
                        }
                    }
                } else if (iDataType == InnovatorDataType.date_) {
                    isCalendar = true;
                    // The marker becomes the current UTC time; any other text goes through
                    // ParseDate with the item context.
                    if (string.Compare(svalue, ConstSetCurrentDateTime, false) == 0) {
                        datevalue = DateTime.UtcNow; 
                    } else {
                        datevalue = CCO.Utilities.ParseDate(itemType, item, itemId, propName, svalue);
                    }
                } else if (iDataType == InnovatorDataType.decimal_) {
                    isDecimal = true;
                    try {
                        // Invariant parsing: "1.5" gives 1.5, but "1,5" raises FormatException and
                        // becomes PropertyValueFormatException. A value beyond the decimal range
                        // becomes PropertyValueOverflowException.
                        decvalue = Convert.ToDecimal(svalue, NumberFormatInfo.InvariantInfo);
                    } catch (FormatException ex) {
                        InnovatorServerException isex = ServerExceptionFactory.Create(
                            CCO.ErrorLookup, 
                            typeof(PropertyValueFormatException),
                            itemType.Name,
                            itemId,
                            CCO.Cache.GetPropertyInfoFromCache(itemType.Id, propName),
                            svalue,
                            item,
                            ex, CCO.GetItem);
                        throw isex;
                    } catch (OverflowException ex) {
                        InnovatorServerException isex = ServerExceptionFactory.Create(
                            CCO.ErrorLookup,
                            typeof(PropertyValueOverflowException),
                            itemType.Name,
                            itemId,
                            CCO.Cache.GetPropertyInfoFromCache(itemType.Id, propName), 
                            svalue,
                            item,
                            ex, CCO.GetItem);
                        throw isex;
                    }
                } else if (iDataType == InnovatorDataType.float_) {
                    isFloat = true;
                    double fTemp = 0.0;
                    try {
                        // Same invariant parsing and error mapping as decimal, with the result
                        // kept as a double.
                        fTemp = Convert.ToDouble(svalue, NumberFormatInfo.InvariantInfo);
                    } catch (FormatException ex) {
                        InnovatorServerException isex = ServerExceptionFactory.Create(
                            CCO.ErrorLookup, 
                            typeof(PropertyValueFormatException),
                            itemType.Name,
                            itemId,
                            CCO.Cache.GetPropertyInfoFromCache(itemType.Id, propName), 
                            svalue,
                            item,
                            ex, CCO.GetItem);
                        throw isex;
                    } catch (OverflowException ex) {
                        InnovatorServerException isex = ServerExceptionFactory.Create(
                            CCO.ErrorLookup, 
                            typeof(PropertyValueOverflowException),
                            itemType.Name,
                            itemId,
                            CCO.Cache.GetPropertyInfoFromCache(itemType.Id, propName), svalue,
                            item,
                            ex, CCO.GetItem);
                        throw isex;
                    }
                    dblvalue = fTemp;
                } else if (iDataType == InnovatorDataType.integer_) {
                    isInteger = true;
                        try {
                            // "3000000000" exceeds Int32 and becomes
                            // PropertyValueOverflowException; "12a" becomes
                            // PropertyValueFormatException.
                            nvalue = Convert.ToInt32(svalue, NumberFormatInfo.InvariantInfo);
                        } catch (FormatException ex) {
                            InnovatorServerException isex = ServerExceptionFactory.Create(
                                CCO.ErrorLookup, 
                                typeof(PropertyValueFormatException),
                                itemType.Name,
                                itemId,
                                CCO.Cache.GetPropertyInfoFromCache(itemType.Id, propName), svalue,
                                item,
                                ex, CCO.GetItem);
                            throw isex;
                        } catch (OverflowException ex) {
                            InnovatorServerException isex = ServerExceptionFactory.Create(
                                CCO.ErrorLookup, 
                                typeof(PropertyValueOverflowException),
                                itemType.Name,
                                itemId,
                                CCO.Cache.GetPropertyInfoFromCache(itemType.Id, propName), svalue,
                                item,
                                ex, CCO.GetItem);
                            throw isex;
                        }
                } else if (iDataType == InnovatorDataType.item_) {
                    // A valid id on a non-system property needs a data source type with a name and
                    // a table. Floating properties are moved to the current generation of the
                    // referenced item.
                    if (Utilities.IsIdValid(svalue, true) && !propInfo.Is_System) {
                        ItemTypeInfo dataSourceItemType = propInfo.GetDataSourceItemType(CCO.Cache);
                        if (string.IsNullOrEmpty(dataSourceItemType.Name) ||
                            string.IsNullOrEmpty(dataSourceItemType.Instance_data))
                        {
                            XML.SetErrorMessage(doc, FaultCodes.Aras_GeneralServerFault,
                                CCO.ErrorLookup.Lookup("AddItem_Implementation_DamagedDataSource"));
                            throw new InnovatorServerException(doc);
                        }

                        if (propInfo.DoFloatToTheLatestVersion){
                            ItemTypeInfo itemsDataSource = propInfo.GetDataSourceItemType(CCO.Cache);
                            if (itemsDataSource != null) {
                                svalue = GetIsCurrentItemId(itemsDataSource, svalue);
                            }
                        }
                    }

                    // A new Property's source_id names the ItemType it belongs to, so that type's
                    // cached properties and entry are cleared.
                    if (string.Equals(itemType.Name, "Property", StringComparison.Ordinal) && string.Equals(propName, "source_id", StringComparison.Ordinal)) {
                        CCO.Cache.ClearPropertiesInCache(svalue);
                        CCO.Cache.ClearServerCacheInternal("ItemType", svalue);
                    }
                } else if (iDataType == InnovatorDataType.list_) {
                    bool isBehavior = string.Equals(propName, "behavior", StringComparison.Ordinal);
                    // A relationship item's behavior is always taken from its relationship type,
                    // replacing any value sent in the request.
                    if (itemType.Is_relationship && isBehavior && !string.Equals(itemType.Name, "RelationshipType", StringComparison.Ordinal)) {
                        RelationshipTypeInfo relTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ByRelatedName, itemType.Id);
                        if (!string.IsNullOrEmpty(relTypeInfo.Behavior)) {
                            svalue = relTypeInfo.Behavior;
                        } else {
                            svalue = null;
                        }
                        // When behavior is empty, fixed or float and the related type is
                        // versionable, a non-empty item_behavior on the source item's current
                        // lifecycle state overrides it.
                        if (svalue == null || string.Compare(svalue, "fixed", false) == 0 || string.Compare(svalue, "float", false) == 0) {
                            string relatedid = relTypeInfo.Related_id;
                            if (!string.IsNullOrEmpty(relatedid)) {
                                ItemTypeInfo relatedItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relatedid);
                                if (relatedItemTypeInfo.Is_versionable) {
                                    // Looked up once and reused for later properties in the loop.
                                    if (itemSources == null) {
                                        itemSources = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, classPath);
                                    }
                                    string script = " SELECT item_behavior " +
                                                    " FROM " + InnDatabase.GetTableName("Life_Cycle_State") + 
                                                    " WHERE id=(SELECT current_state " +
                                                    "           FROM " + innovatorDatabase.GetTableName(itemSources.Instance_data) + 
                                                    "           WHERE id=@id)" +
                                                    "  AND NULLIF(item_behavior,'') IS NOT NULL";
                                    nonUpdateScriptParameters.Clear();
                                    nonUpdateScriptParameters.Add("@id", InnovatorDataType.item_, itemSourceId);
                                    IInnovatorDataSet ids = innovatorDatabase.ExecuteSelectCommand(script, nonUpdateScriptParameters);
                                    if (!ids.Eof) {
                                        svalue = Conversions.ToString(ids["item_behavior", ""]);
                                    }
                                }
                            }
                        }
                    } else if (!isBehavior && string.IsNullOrEmpty(svalue)) {
                        svalue = null;
                        isSet = true;
                    }
                } else if (iDataType == InnovatorDataType.sequence_) {
                    string errorString = null;
                    string sourceidSeq = propInfo.Data_source;
                    // Any supplied value is discarded and the next sequence value is taken. If
                    // both the data source and the next value are missing, the later message is
                    // the one reported.
                    if (string.IsNullOrEmpty(sourceidSeq)) {
                        errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_CantFindSourceSequence", propName, itemType.Name);
                    }
                    svalue = innovatorDatabase.GetNextSequenceValue("id", sourceidSeq);
                    if (string.IsNullOrEmpty(svalue)) {
                        errorString = CCO.ErrorLookup.Lookup("AddItem_Implementation_CantGetNextSeqValue", propName, itemType.Name);
                    }
                    if(!string.IsNullOrEmpty(errorString)) {
                        XML.SetErrorMessage(doc, FaultCodes.Aras_GeneralServerFault, errorString);
                        throw new InnovatorServerException(doc);
                    }
                } else if (iDataType == InnovatorDataType.string_) {
                    string translatedPropName = propName;
                    // Translation properties are tested by their multilingual property name. An
                    // empty label becomes DBNull, and the pattern test skips label, major_rev and
                    // keyed_name.
                    if (propInfo.Is_translation) {
                        translatedPropName = propInfo.Ml_prop_name;
                    }
                    if (string.Equals("label", translatedPropName, StringComparison.Ordinal) && 
                        string.IsNullOrEmpty(svalue)) {
                        svalue = null;
                        isSet = true;
                    }
                    if (!string.Equals("label", translatedPropName, StringComparison.Ordinal) && 
                        !string.Equals("major_rev", propName, StringComparison.Ordinal) &&
                        !string.Equals("keyed_name", propName, StringComparison.Ordinal)) {
                        Utilities.TestForPatternMistmatch(CCO.ErrorLookup, itemType, propInfo, svalue);
                    }
                } else if(iDataType == InnovatorDataType.mv_list_) {
                    var mvListItems = item.SelectNodes(xpath + "/Item");
                    // With no scalar value and no nested Item children, the column is DBNull;
                    // otherwise the nested items are converted to stored form through the list
                    // cache.
                    if (string.IsNullOrEmpty(svalue) && mvListItems.Count == 0) {
                        svalue = null;
                        isSet = true;
                    } else {
                        svalue = CCO.Cache.GetListFromCache(propInfo.Data_source, CriteriaType.Id).MVList.ConvertToSaveInDB(propInfo.XmlElement(item, false), CCO);
                    }
                }

                string valueScriptParameterName = "@" + propName;

                // Precedence: isSet (DBNull), then date, integer, float, decimal, then string. A
                // null string that is not isSet adds no parameter, so that column is left out of
                // the insert.
                if (isSet) {
                    if (string.Equals(propName, "voting_weight", StringComparison.Ordinal)) {
                        innovatorDBCommandParameters.Add(valueScriptParameterName, iDataType).Value = propInfo.Default_value;
                    } else {
                        innovatorDBCommandParameters.Add(valueScriptParameterName, iDataType).Value = DBNull.Value;
                    }
                } else if (isCalendar) {
                    innovatorDBCommandParameters.Add(valueScriptParameterName, iDataType).Value = datevalue;
                } else if (isInteger) {
                    innovatorDBCommandParameters.Add(valueScriptParameterName, iDataType).Value = nvalue;
                } else if (isFloat) {
                    innovatorDBCommandParameters.Add(valueScriptParameterName, iDataType).Value = dblvalue;
                } else if (isDecimal) {
                    innovatorDBCommandParameters.Add(valueScriptParameterName, iDataType).Value = decvalue;
                } else if (svalue != null) {
                    innovatorDBCommandParameters.Add(valueScriptParameterName, iDataType).Value = svalue;
                }
            }

            // For a Property whose data_type came out as ml_string, the collected parameters are
            // adjusted by I18NHelper before return.
            if (string.Equals(itemType.Name, "Property", StringComparison.Ordinal) &&
                innovatorDBCommandParameters["@data_type"] != null &&
                string.Equals(innovatorDBCommandParameters["@data_type"].Value as string, "ml_string", StringComparison.Ordinal))
            {
                I18NHelper.HandleUnchangebleProps(innovatorDBCommandParameters);
            }

            return innovatorDBCommandParameters;
        }

        /// <summary>
        /// Adds the id only when absent, so repeated calls keep one entry.
        /// </summary>
        internal void RegisterNewIsRelationshipItemType(string itemTypeId) {
            if(!_newIsRelationshipItemTypes.Contains(itemTypeId)) {
                _newIsRelationshipItemTypes.Add(itemTypeId, true);
            }
        }

        /// <summary>
        /// Runs after a new ItemType's relationships are added. A polymorphic type's table is
        /// dropped, using a case-insensitive match on implementation_type. A relationship type gets
        /// a generated RelationshipType, and a versionable non-polymorphic type gets the version
        /// unique constraint.
        /// </summary>
        private void AfterItemTypeWithRelationshipsAdd(XmlElement itemType, string itemTypeTableName) {
            
            string impltype = CCO.XML.GetItemProperty(itemType, "implementation_type");
            if (string.Equals("polymorphic", impltype, StringComparison.OrdinalIgnoreCase))
            {
                InnDatabase.DropTable(itemTypeTableName);
            }
            
            string newItemTypeId = itemType.GetAttribute("id");
            string itemTypeName = XML.GetNodeElement(itemType, "name");
            bool isRelationship = string.Compare(XML.GetNodeElement(itemType, "is_relationship"), "1", false) == 0;
            // The generated RelationshipType takes its source and related ids from the data_source
            // of the source_id and related_id Property items. A missing Property leaves an empty
            // element.
            if(isRelationship && !_newIsRelationshipItemTypes.Contains(newItemTypeId)) {
                RegisterNewIsRelationshipItemType(newItemTypeId);
                XmlNode sourceId = itemType.SelectSingleNode("Relationships/Item[@type='Property' and name='source_id']");
                XmlNode relatedId = itemType.SelectSingleNode("Relationships/Item[@type='Property' and name='related_id']");
                XmlDocument newRelTypeDom = XML.CreateNewXMLDocument(
                    "<Item type='RelationshipType' action='add' doGetItem='0'><name>" +
                    itemTypeName +
                    "</name><relationship_id>" + newItemTypeId +
                    "</relationship_id><source_id>" +
                    ((sourceId == null) ? "" : XML.GetNodeElement(sourceId, "data_source")) +
                    "</source_id><related_id>" +
                    ((relatedId == null) ? "" : XML.GetNodeElement(relatedId, "data_source")) +
                    "</related_id></Item>");
                XmlDocument relTypeResponse = XML.CreateNewXMLDocument();
                // Added through the normal path, so it gets the same checks and post-processing;
                // any fault is thrown.
                AddItemImpl(newRelTypeDom, relTypeResponse);
                if (XML.HasAnyFault(relTypeResponse)) {
                    throw new InnovatorServerException(relTypeResponse);
                }
            }
            if(string.Compare(XML.GetNodeElement(itemType, "is_versionable"), "1", false) == 0 && 
                string.Compare("polymorphic", impltype, false) != 0) {
                CCO.DB.InnDatabase.AddVersionUniqueConstraint(itemTypeTableName);
            }
        }


        /// <summary>
        /// Finds the relationship ItemType's table, either by id in relationship_id or by the name
        /// of a nested Item. It then adds a foreign key from source_id and from related_id to the
        /// tables of the referenced ItemTypes, for each one that is given.
        /// </summary>
        private static void AfterRelationshipTypeWithRelationshipsAdd(
            XmlNode relationshipType, IInnovatorDatabase conn, Cache cache, IErrorLookup errorLookup) 
        {
            XmlDocument exceptionDoc = XML.CreateNewXMLDocument();
            InnovatorDBCommandParameterCollection nonUpdateScriptParameters = new InnovatorDBCommandParameterCollection();

            string script;
            XmlNode relationshipIdNode = relationshipType.SelectSingleNode("relationship_id/Item");
            // Without a nested Item the element text is taken as an ItemType id, and if the
            // element is missing too the add fails.
            if(relationshipIdNode == null) {
                XmlNode relationshipIdElem = relationshipType.SelectSingleNode("relationship_id");
                if(relationshipIdElem == null) {
                    string lookupStr = errorLookup.Lookup("AddItem_Implementation_RelNotFound");
                    XML.SetErrorMessage(exceptionDoc, FaultCodes.Aras_GeneralServerFault, lookupStr, 
                        "relationship_id could not be found");
                    throw new InnovatorServerException(exceptionDoc);
                }
                script = "SELECT instance_data FROM " + conn.GetTableName("ITEMTYPE") + " WHERE id=@id";
                nonUpdateScriptParameters.Clear();
                nonUpdateScriptParameters.Add("@id", InnovatorDataType.item_, relationshipIdElem.InnerText);
            }else{
                XmlNode nameElem = relationshipIdNode.SelectSingleNode("name");
                if (nameElem == null) {
                    string lookupStr = errorLookup.Lookup("AddItem_Implementation_ItemTypeNameNotFound");
                    XML.SetErrorMessage(exceptionDoc, FaultCodes.Aras_GeneralServerFault, lookupStr, 
                        "SelectSingleNode of name returned Nothing");
                    throw new InnovatorServerException(exceptionDoc);
                }
                script = "SELECT instance_data FROM " + conn.GetTableName("ITEMTYPE") + " WHERE name=@name";
                nonUpdateScriptParameters.Clear();
                nonUpdateScriptParameters.Add("@name", InnovatorDataType.string_, nameElem.InnerText);
            }

            // Only the instance_data of the first returned row is used.
            string tableNumber = Conversions.ToString(conn.ExecuteSelectCommand(script, nonUpdateScriptParameters)["instance_data"]);
            if (!string.IsNullOrEmpty(XML.GetNodeElement(relationshipType, "source_id"))) {
                XmlNode sourceIdElem = relationshipType.SelectSingleNode("source_id/Item");
                ItemTypeInfo sourceIdItemTypeInfo;
                if(sourceIdElem == null) {
                    sourceIdItemTypeInfo = cache.GetItemTypeFromCache(CriteriaType.Id, 
                        XML.GetNodeElement(relationshipType, "source_id"));
                } else {
                    sourceIdItemTypeInfo = cache.GetItemTypeFromCache(CriteriaType.Name, XML.GetNodeElement(sourceIdElem, "name"));
                }
                string sourceTableName = sourceIdItemTypeInfo.Instance_data;
                // A referenced ItemType with an empty Instance_data has no table yet, so no
                // foreign key can be created and the add fails.
                if(string.IsNullOrEmpty(sourceTableName)){
                    string lookupStr = errorLookup.Lookup("AddItem_Implementation_RelTypeSourceUnsaved");
                    XML.SetErrorMessage(exceptionDoc, FaultCodes.Aras_GeneralServerFault, lookupStr,
                        "ItemType is unsaved because the instance_data property is empty.");
                    throw new InnovatorServerException(exceptionDoc);
                }
                string newFkName = conn.GetNewFKName();
                script = "ALTER TABLE " + conn.GetTableName(tableNumber) + " ADD CONSTRAINT " +
                          newFkName + " FOREIGN KEY (source_id) REFERENCES " +
                          conn.GetTableName(sourceTableName) + " (id)";
                conn.ExecuteSQL(script);
            }

            if (!string.IsNullOrEmpty(XML.GetNodeElement(relationshipType, "related_id"))) {
                XmlNode relatedIdElem = relationshipType.SelectSingleNode("related_id/Item");
                ItemTypeInfo relatedIdItemTypeInfo;
                if(relatedIdElem == null) {
                    relatedIdItemTypeInfo = cache.GetItemTypeFromCache(CriteriaType.Id, 
                        XML.GetNodeElement(relationshipType, "related_id"));
                } else {
                    relatedIdItemTypeInfo = cache.GetItemTypeFromCache(
                        CriteriaType.Name, XML.GetNodeElement(relatedIdElem, "name"));
                }
                string relatedTableName = relatedIdItemTypeInfo.Instance_data;
                if(string.IsNullOrEmpty(relatedTableName)){
                    string lookupStr = errorLookup.Lookup("AddItem_Implementation_RelTypeRelatedUnsaved");
                    XML.SetErrorMessage(exceptionDoc, FaultCodes.Aras_GeneralServerFault, lookupStr);
                    throw new InnovatorServerException(exceptionDoc);
                }
                string newFkName = conn.GetNewFKName();
                script = "ALTER TABLE " + conn.GetTableName(tableNumber) + " ADD CONSTRAINT " +
                        newFkName + " FOREIGN KEY (related_id) REFERENCES " +
                        conn.GetTableName(relatedTableName) + " (id)";
                conn.ExecuteSQL(script);
            }
        }

        private void AfterPropertyAdd(XmlElement aProperty, AddItemImplementationAdditionalInfo additionalItemInfo)
        {
            string columnName = GetItemProperty(aProperty, "name");
            if (Constants.AutoGeneratedColumns.IsMatch(columnName)) {
                //Some columns should not be added to the table by object related properties,
                //since such columns are added automatically.
                return;
            }

            string propId = aProperty.GetAttribute("id");
            InnovatorDataType dataType = DataTypesConverter.StringToInnDataTypes(GetItemProperty(aProperty, "data_type"));
            string storedLength = GetItemProperty(aProperty, "stored_length");
            string precision = GetItemProperty(aProperty, "prec");
            string scale = GetItemProperty(aProperty, "scale");
            bool nullable = !string.Equals(GetItemProperty(aProperty, "is_required"), "1", StringComparison.Ordinal);
            bool keyed = string.Equals(GetItemProperty(aProperty, "is_keyed"), "1", StringComparison.Ordinal);
            bool indexed = string.Equals(GetItemProperty(aProperty, "is_indexed"), "1", StringComparison.Ordinal);
            string sourceId = GetItemProperty(aProperty, "source_id");
            string defaultValue = GetItemProperty(aProperty, "default_value");
            
            // A table supplied by the new-ItemType path wins; otherwise the table comes from the
            // ItemType named by source_id.
            string tableNameToUse = additionalItemInfo.TableNameToUseInAfterPropertyAdd;
            if (string.IsNullOrEmpty(tableNameToUse)) {
                var sourceItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, sourceId);
                tableNameToUse = sourceItemTypeInfo.Instance_data;
            }

            InnovatorDBColumn db = null;
            PropertyTranslationsList toTranslationList = null;
            // Translations are fetched only when one of the two branches below will read them:
            // ml_string columns or a missing default value.
            if(dataType == InnovatorDataType.ml_string_ || string.IsNullOrEmpty(defaultValue)) {
                toTranslationList = I18NHelper.GetTranslationsList4Property(columnName, sourceId);
            }
            if(dataType == InnovatorDataType.ml_string_) {
                foreach (PropertyTranslationsList.TranslationInfo translationProp in toTranslationList) {
                    db = new InnovatorDBColumn(translationProp.Name, InnovatorDataType.string_);
                    db.DefaultValue = translationProp.Default_value;
                    db.Collation = translationProp.Lang_collation;
                    if (!string.IsNullOrEmpty(storedLength)) {
                        db.StoredLength = Convert.ToInt32(storedLength, System.Globalization.CultureInfo.InvariantCulture);
                    }
                    db.Nullable = nullable;
                    InnDatabase.AddColumn(tableNameToUse, db);
                }
            } else {
                if(dataType == InnovatorDataType.decimal_) {
                    // A decimal column gets a user-defined type named "DATA_TYPE_" plus the
                    // property id, with empty scale treated as 0 and nullability taken from
                    // is_required.
                    string compositeDataType = InnDatabase.GetSQLType(dataType, null, precision,
                        string.IsNullOrEmpty(scale) ? 0 : Conversions.ToInteger(scale));
                    string compositeDataTypeLast = null;
                    if (nullable) {
                        compositeDataTypeLast = " NULL";
                    } else {
                        compositeDataTypeLast = " NOT NULL";
                    }
                    InnDatabase.CreateUserDefinedDataType("DATA_TYPE_" + propId, compositeDataType, compositeDataTypeLast);
                }
                db = new InnovatorDBColumn(columnName, dataType);
                if (!string.IsNullOrEmpty(scale)) {
                    db.Scale = Convert.ToInt32(scale, System.Globalization.CultureInfo.InvariantCulture);
                }
                db.Precision = precision;
                db.Nullable = nullable;
                if (!string.IsNullOrEmpty(storedLength)) {
                    db.StoredLength = Convert.ToInt32(storedLength, System.Globalization.CultureInfo.InvariantCulture);
                }
                // With no default, the first non-empty translation default is used. For example,
                // translations with defaults "" and "0" give "0".
                if(string.IsNullOrEmpty(defaultValue)) {
                    foreach(PropertyTranslationsList.TranslationInfo translation in toTranslationList) {
                        defaultValue = translation.Default_value;
                        if (!string.IsNullOrEmpty(defaultValue)) {
                            break;
                        }
                    }
                }
                db.DefaultValue = defaultValue;
                InnDatabase.AddColumn(tableNameToUse, db);
                if (dataType == InnovatorDataType.md5_) {
                    InnDatabase.AddMd5ColumnProtection(tableNameToUse, columnName);
                }
                if(indexed) {
                    InnDatabase.AddIndex(tableNameToUse, columnName);
                }
                if(keyed) {
                    DB.AddToUniqueConstraint(InnDatabase, sourceId, tableNameToUse, propId, columnName);
                }
            }
        }

        /// <summary>
        /// Rebuilds a relationship request as a plain add of the relationship type and inserts it
        /// through AddItem_Implementation. It then applies any nested related item and patches
        /// related_id and inherited access columns by UPDATE. Finally it fires onAfterAdd unless
        /// onAdd handlers exist, and refreshes caches. A fault written into outDom is followed by a
        /// return instead of a throw.
        /// </summary>
        internal void AddRelationshipEx(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, bool permissionCheck, 
                                      string parentTypeName, string itemTypeTableName) {

            XmlDocument relatedDom = null;
            XmlElement relationship = CCO.XML.GetNotNullRequestItem(inDom);
            string itemId = relationship.GetAttribute("id");

            ItemTypeInfo relationshipItemType = CCO.Cache.GetItemTypeFromCache(relationship);
            RelationshipTypeInfo relationshipTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ByParentName, relationshipItemType.Name);
            InnovatorDatabase innDb = InnDatabase;
            string relationshipTableName = innDb.GetTableName(relationshipTypeInfo);

            ItemTypeInfo sourceItemTypeInfo = null;
            // A relationship type with no source type needs source_type in the request, and that
            // value is looked up as an ItemType id.
            if (string.IsNullOrEmpty(relationshipTypeInfo.Source_id)) {
                
                string sourceTypeName = XML.GetNodeElement(relationship, "source_type");
                if (string.IsNullOrEmpty(sourceTypeName)){
                    throw new ArgumentException("Property with name=source_type is not specified for 'for all' relationship.");
                }
                sourceItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, sourceTypeName);
            } else {
                sourceItemTypeInfo = CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Id, relationshipTypeInfo.Source_id);
            }
            // Request behavior wins; otherwise the relationship type's behavior is used.
            string newBehavior = GetItemProperty(relationship, "behavior");
            if (string.IsNullOrEmpty(newBehavior)) {
                newBehavior = relationshipTypeInfo.Behavior;
            }
                
            string sourceId = GetItemProperty(relationship, "source_id");
            // An invalid source id ends the call with a fault in outDom, except for
            // RelationshipType, which may be added without a source.
            if (!Utilities.IsIdValid(sourceId, false) && !string.Equals(relationshipTypeInfo.Name, "RelationshipType", StringComparison.Ordinal))
            {
                string lookupstr = CCO.ErrorLookup.Lookup("AddRelationshipEx_NoSourceItem");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, lookupstr, "ItemMethods: AddRelationshipEx: Source item for " + relationshipTypeInfo.Name + " is not specified");
                return;
            }


            // Only the direct path asks for checks; nested relationships from AddItemRelationships
            // pass false.
            if (permissionCheck)
                CheckCanAddPermissions(relationshipItemType, sourceItemTypeInfo, relationship, itemId, sourceId);


            string relatedItemId = null;
            // relatedItemIdIsNull records whether related_id was sent as an explicit null. It decides
            // later whether related_id is removed from the response or written back into it.
            bool relatedItemIdIsNull = XML.IsItemPropertyNullInternal(relationship, "related_id");
            XmlElement elementRelatedItem = (XmlElement)relationship.SelectSingleNode("related_id/Item");

            var addItemInfo = new AddItemImplementationAdditionalInfo();
            if (elementRelatedItem == null) {
            
                // An explicit null or an empty related_id is treated as no related item and
                // flagged as null.
                if (relatedItemIdIsNull) {
                    relatedItemId = null;
                } else {
                    relatedItemId = GetItemProperty(relationship, "related_id");
                    if (string.IsNullOrEmpty(relatedItemId)) {
                        relatedItemId = null;
                        relatedItemIdIsNull = true;
                    }
                }
                
            }else{

                // The related_id element is taken out of the relationship, so the relationship
                // insert does not carry the nested item. The related item is applied after the row
                // exists, with SafeAddDependent so a dependent type passes the check.
                relationship.RemoveChild(elementRelatedItem.ParentNode);

                addItemInfo.SafeAddDependent = true;

                if (elementRelatedItem.HasAttribute("id")) {
                    relatedItemId = elementRelatedItem.GetAttribute("id");
                } else {
                    relatedItemId = null;
                }

                relatedDom = CreateXMLDocument();
                relatedDom.LoadXml(elementRelatedItem.OuterXml);
                
            }
                
            string sortOrder = GetItemProperty(relationship, "sort_order");
            // With no sort_order, the value comes straight from GetMaxSortOrder for this source in
            // the relationship table.
            if (string.IsNullOrEmpty(sortOrder)) {
                sortOrder = Conversions.ToString(CCO.ItemMethods.GetMaxSortOrder(relationshipTableName, sourceId));
            }

            XmlDocument addItemDom = XML.CreateNewXMLDocument("<Item />");
            XmlElement item = addItemDom.DocumentElement;
            // The new request copies every attribute, then forces type, action and id. It copies
            // every child except related_id. A plain related id becomes an attribute, which
            // AddItem_Implementation reads back.
            foreach (XmlNode attribute in relationship.SelectNodes("@*"))
                item.SetAttribute(attribute.Name, attribute.Value);
            item.SetAttribute("type", relationshipTypeInfo.Name);
            item.SetAttribute("action", "add");
            if (!string.IsNullOrEmpty(itemId))
                item.SetAttribute("id", itemId);
            item.SetAttribute("rel_rules_checked", "1");
            foreach (XmlNode n1 in relationship.SelectNodes("*[local-name(.)!='related_id']"))
                item.AppendChild(item.OwnerDocument.ImportNode(n1, true));
            if(relatedItemId != null)  
                item.SetAttribute("related_id", relatedItemId);
            XML.SetItemProperty(item, "source_id", sourceId);
            XML.SetItemProperty(item, "behavior", newBehavior);
            XML.SetItemProperty(item, "sort_order", sortOrder);

            // When no parent name was given, the source item type's name is used, if one was
            // found.
            if (string.IsNullOrEmpty(parentTypeName) && sourceItemTypeInfo != null) {
                parentTypeName = sourceItemTypeInfo.Name;
            }

            // These options make the recursive call do the insert, skip its own onAfterAdd, and
            // use the given table for any new Property columns.
            var relationshipAddItemInfo = new AddItemImplementationAdditionalInfo();
            relationshipAddItemInfo.TypeNameOfParentItem = parentTypeName;
            relationshipAddItemInfo.TableNameToUseInAfterPropertyAdd = itemTypeTableName;
            relationshipAddItemInfo.IsCalledFromAddRelationshipEx = true;
            relationshipAddItemInfo.SkipOnAfterAdd = true;
            CCO.AddItem.AddItemEx(addItemDom, outDom, relationshipAddItemInfo, relatedDom);


            if (XML.HasAnyFault(outDom))
                return;
            // The response item is read again so the id is the one actually stored, including a
            // generated one.
            relationship = CCO.XML.GetNotNullResponseItem(outDom);
            itemId = relationship.GetAttribute("id");
            
            CCO.Transaction.TransactionAddRelToCheckIfNeed(relationshipTypeInfo, ref sourceId );
            
            // The nested related item is applied only now; exactly one result item is accepted.
            // The response's related_id is then replaced by that full item, and its id is used for
            // the UPDATE.
            if (elementRelatedItem != null)
            {
                XmlDocument dom = CreateXMLDocument();
                CCO.ApplyItem.ApplyItem(ref relatedDom, addItemInfo, ref dom);
                if (XML.HasAnyFault(dom))
                {
                    XML.CopyXmlDocument(outDom, dom);

                    if (XML.HasZeroFault(outDom)) {
                        XML.SetFaultCode(outDom, FaultCodes.Aras_GeneralServerFault);
                    }

                    return;

                }
                XmlNodeList relatedItems = dom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
                if (relatedItems.Count != 1)
                {
                    string lookupstr = CCO.ErrorLookup.Lookup("AddRelationshipEx_RelatedShouldBeOnlyOne");
                    XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, lookupstr, "ItemMethods: AddRelationshipEx: " + Conversions.ToString(relatedItems.Count) + " related items found. Must be one and only one.");
                    return;
                }
                XML.SetItemProperty(relationship, "related_id", "");
                elementRelatedItem = (XmlElement)relatedItems.Item(0);
                XmlNode relatedIdNode = relationship.SelectSingleNode("related_id");
                relatedIdNode.AppendChild(outDom.ImportNode(elementRelatedItem, true));
                relatedItemId = elementRelatedItem.GetAttribute("id");
            }else{
                // Without a nested item, a plain related id is written back into the response
                // item.
                if (relatedItemId != null)
                {
                    if (relatedItemIdIsNull)
                    {
                        XML.RemoveItemProperty(relationship, "related_id");
                    }else{
                        XML.SetItemProperty(relationship, "related_id", relatedItemId);
                    }
                }
            }

            // Row patches run after the insert: related_id and inherited access first, then
            // RelationshipType metadata.
            UpdateValueOrRelatedIdAndPermission(innDb, relationshipTypeInfo, relationshipItemType, sourceItemTypeInfo, relatedItemId, newBehavior, sourceId, relationship, itemId);
            UpdateValueOfRelatedIdInDbAndCache(innDb, relationshipTypeInfo, relatedItemId, relatedItemIdIsNull, itemId);


            
            // onAfterAdd fires here only when the relationship type has no onAdd event. Handlers
            // get a deep copy of the response, not outDom itself.
            if (CCO.Cache.GetEventFromCache(relationshipItemType.Id, "onAdd").Count < 1) {
                var res = XML.CreateNewXMLDocument("<Empty />");
                res.ReplaceChild(res.ImportNode(outDom.DocumentElement.CloneNode(true), true), res.DocumentElement);
                var onAfterAddEventDataDict = new Dictionary<XmlDocument,object>();
                var onAfterAddEventArgs = 
                    new OnAfterAddEventArgs(relationshipItemType.Id, itemId, new []{itemId}, relatedItemId);
                onAfterAddEventDataDict.Add(res, onAfterAddEventArgs);
                CCO.ServerEvents.Execute(relationshipItemType, "onAfterAdd", EventSpecificData.OnAfterAdd, onAfterAddEventDataDict, true);
            }

            // When the source type is not yet listed for this relationship type, its cached
            // relationship types are cleared.
            if(string.Compare(relationshipTypeInfo.Name, "RelationshipType", false) != 0 && 
               !relationshipTypeInfo.SourceItemTypes(innDb).Contains(sourceItemTypeInfo.Id)) 
            {
                CCO.Cache.ClearRelTypesInternal(relationshipTypeInfo.Id);
            }
        }

        /// <summary>
        /// A relationship that takes access from its source needs can_update on the new
        /// relationship, checked through PermissionsInfo2AddRelationship. Any other relationship
        /// runs its own HasCanAdd.
        /// </summary>
        private void CheckCanAddPermissions(ItemTypeInfo relationshipItemTypeInfo, ItemTypeInfo sourceItemTypeInfo, XmlElement item, string itemId, string sourceId)
        {
            if (!relationshipItemTypeInfo.IsRelationshipAndUseSrcAccess){
                relationshipItemTypeInfo.HasCanAdd(CCO.ErrorLookup, CCO.GetItem, item, true);
            }else{
                CCO.Permissions.CheckPermissions(
                    relationshipItemTypeInfo, 
                    new string[]{itemId}, 
                    PermissionType.can_update,
                    new Permissions.PermissionsInfo2AddRelationship(sourceId, sourceItemTypeInfo.Id));
            }
        }

/// <summary>
/// Builds one UPDATE for the new relationship row. It sets related_id, moved to the current
/// generation for float and hard_float behavior on a versionable non-polymorphic related type. It
/// also copies permission, team, owner and manager from the source row when access comes from the
/// source.
/// </summary>
private void UpdateValueOrRelatedIdAndPermission(InnovatorDatabase innovatorDatabase, RelationshipTypeInfo relationshipType, 
            ItemTypeInfo relatedItemType, ItemTypeInfo sourceItemType, string relatedItemId, string newBehavior, 
            string sourceId, XmlElement rel, string itemId)
        {
            var innovatorDBCommandParameters = new InnovatorDBCommandParameterCollection();
            string scriptPart = "";
            
            if (relatedItemId != null){ 
                var versionControl = false;
                if (!string.IsNullOrEmpty(relationshipType.Related_id)){ 

                    ItemTypeInfo relatedForRelIT = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relationshipType.Related_id);
                    versionControl = relatedForRelIT.Is_versionable && relatedForRelIT.Implementation_type != ImplementationType.Polymorphic &&
                                        (string.Equals(newBehavior, "float", StringComparison.Ordinal) || string.Equals(newBehavior, "hard_float", StringComparison.Ordinal));
                }
                if (versionControl){
                    string relatedTableName = innovatorDatabase.GetTableName(relationshipType.Related_instance_data);
                    scriptPart = "    [RELATED_ID] = (SELECT [id] " +
                                 "\r\n                       FROM   " + relatedTableName +
                                 "\r\n                       WHERE  [IS_CURRENT] = @is_current " +
                                 "\r\n                              AND [CONFIG_ID] = (SELECT [CONFIG_ID] " +
                                 "\r\n                                                 FROM   " + relatedTableName +
                                 "\r\n                                                 WHERE  [ID] = @related_id)) " +
                                 "\r\n";


                    innovatorDBCommandParameters.Add("@is_current", InnovatorDataType.boolean_, "1");
                    
                }else{
                    scriptPart = "[RELATED_ID] = @related_id";
                }
                innovatorDBCommandParameters.Add("@related_id", InnovatorDataType.item_, relatedItemId);
            }
            // The access columns come from a derived table over the source row, giving an UPDATE
            // ... SET ... FROM (...) AS src form.
            if (relatedItemType.IsRelationshipAndUseSrcAccess && sourceItemType != null && !string.IsNullOrEmpty(sourceId))
            {
                if (scriptPart.Length > 0){
                    scriptPart = scriptPart + ",";    
                }
                scriptPart = scriptPart + "       [PERMISSION_ID] = src.[PERMISSION_ID], " +
                                          "\r\n       [TEAM_ID] = src.[TEAM_ID], " +
                                          "\r\n       [OWNED_BY_ID] = src.[OWNED_BY_ID], " +
                                          "\r\n       [MANAGED_BY_ID] = src.[MANAGED_BY_ID] " +
                          "\r\nFROM   (SELECT [PERMISSION_ID], " +
                          "\r\n               [TEAM_ID], " +
                          "\r\n               [OWNED_BY_ID], " +
                          "\r\n               [MANAGED_BY_ID] " +
                          "\r\n        FROM   " + InnDatabase.GetTableName(sourceItemType) + 
                          "\r\n        WHERE  [ID] = @srcId) AS src " +
                          "\r\n";
                innovatorDBCommandParameters.Add("@srcId", InnovatorDataType.item_, sourceId);
            }
            // No UPDATE runs when there is neither a related id nor inherited access. For example,
            // a plain related id alone gives "UPDATE <table> SET[RELATED_ID] = @related_id WHERE
            // [ID] = @id" with line breaks.
            if (!string.IsNullOrEmpty(scriptPart))
            {
                CultureInfo culture = CultureInfo.InvariantCulture;
                string generatedScript = "{2}UPDATE {0}{2}SET{1}{2}WHERE [ID] = @id";
                
                var formatArgs = new object[3];
                formatArgs[0] = innovatorDatabase.GetTableName(relationshipType);
                formatArgs[1] = scriptPart;
                formatArgs[2] = "\r\n";
                
                string script = string.Format(culture, generatedScript, formatArgs);
                innovatorDBCommandParameters.Add("@id", InnovatorDataType.item_, itemId);
                var onErrorHandler = new ExceptionNormalizer(itemId, relatedItemType, CCO, rel);
                innovatorDatabase.ExecuteSQL(script, innovatorDBCommandParameters, onErrorHandler);
            }
        }

        /// <summary>
        /// For RelationshipType items only, and only when related_id was given or sent as null. The
        /// cached relationship type is reloaded, and its relationship ItemType's related_id
        /// property is pointed at the new related type. A foreign key is added when a related type
        /// is given, and the affected caches are cleared.
        /// </summary>
        private void UpdateValueOfRelatedIdInDbAndCache(IInnovatorDatabase innovatorDatabase, RelationshipTypeInfo relationshipType, string relatedItemId, bool relatedItemIdIsNull, string itemId)
        {
            if (relatedItemId != null || relatedItemIdIsNull)
            {
                if (string.Equals(relationshipType.Name, "RelationshipType", StringComparison.Ordinal))
                {
                    CCO.Cache.ClearRelTypesInternal(itemId);
                    RelationshipTypeInfo relTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ById, itemId);
                    string relationshipId = null;
                    // A RelationshipType without a Relationship_id after reload is reported as
                    // damaged and thrown.
                    if (!string.IsNullOrEmpty(relTypeInfo.Relationship_id))
                    {
                        relationshipId = relTypeInfo.Relationship_id;
                    }
                    else
                    {
                        XmlDocument dom = XML.CreateNewXMLDocument();
                        string lookupstr = CCO.ErrorLookup.Lookup("AddRelationshipEx_RelTypeDamaged");
                        XML.SetErrorMessage(dom, FaultCodes.Aras_GeneralServerFault, lookupstr, "ItemMethods: AddRelationshipEx: the relationship does not have a relationship id");
                        throw new InnovatorServerException(dom);
                    }
                    UpdateItemProxy.UpdateDataSourceForProperty(CCO ,relationshipId, "related_id", relatedItemId, false);
                    if (!string.IsNullOrEmpty(relatedItemId))
                    {
                        ItemTypeInfo relatedItemItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relatedItemId);
                        UpdateItemProxy.AddConstraint(innovatorDatabase, relTypeInfo.Instance_data, relatedItemItemType.Instance_data, "related_id");
                    }
                    CCO.Cache.ClearPropertiesInCache(relationshipId);
                    CCO.Cache.ClearCachedItemInternal("ItemType", relationshipId);
                }
            }
        }

        #endregion

        /// <summary>
        /// Public ref-parameter entry kept for older callers; the references are never reassigned,
        /// and the call behaves like AddItemImpl.
        /// </summary>
        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        public void AddItem(ref System.Xml.XmlDocument itemDom, ref System.Xml.XmlDocument responseDom)
        {
            this.AddItemImpl(itemDom, responseDom);
        }

        #endregion
    }
}
