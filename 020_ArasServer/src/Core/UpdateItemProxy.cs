/*
 * Applies an update request to one or more existing items. It checks the request, builds one
 * parameterised UPDATE per target id from the item type's property list, and runs it. It then
 * applies relationships, permission changes, lifecycle resets and history, and builds the
 * response. UpdateItem runs a List-name check for polymorphic ItemTypes and then hands the
 * resolved ids to UpdateItem_Implementation. When the item being updated is itself a
 * RelationshipType or a Property, that method calls the schema helpers, which add, drop, rename or
 * alter tables, columns, foreign keys, indexes and user-defined types. UpdateItemInstructions
 * carries state between these helpers: Md5Params, RebuildKeyedName and RebuildUniqueConstraint are
 * set before the UPDATE and read after it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

using System.Globalization;
using System.Linq;
using System.Xml;
using Aras.VisualBasic.CompilerServices;
using Information = Microsoft.VisualBasic.Information;

namespace Aras.Server.Core {
    /// <summary>
    /// Update logic for one call context; every member reaches the cache, database, history,
    /// permissions and event services through CCO, InnDatabase and the static XML helpers.
    /// </summary>
    public class UpdateItemProxy : CCProxy {
        /// <summary>
        /// Only code in the same assembly can create the proxy; the call context is handed to
        /// CCProxy, which the members below read it through.
        /// </summary>
        internal UpdateItemProxy(CallContext callContext)
            : base(callContext) {
        }

        /// <summary>
        /// Public entry point that supplies a newly constructed UpdateItemInstructions, so lock,
        /// permission and versioning behaviour follows that type's default field values.
        /// </summary>
        public void UpdateItem(XmlDocument itemDom, XmlDocument responseDom) {
            UpdateItem(itemDom, new UpdateItemInstructions(), responseDom);
        }

        /// <summary>
        /// Validates polymorphic ItemType renames against existing Lists for every target id, then
        /// runs the real update with the same id array. Faults go into responseDom and end the call
        /// before anything is written.
        /// </summary>
        internal void UpdateItem(XmlDocument itemDom, UpdateItemInstructions instructions, XmlDocument responseDom) {
            // The request must contain an Item element; the item type is then resolved from that
            // element through the cache.
            XmlElement item = CCO.XML.GetNotNullRequestItem(itemDom);
            ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(item);

            // Resolves the set of ids the request targets; the same array is later passed
            // unchanged as idsToUpdate, so ids are resolved only once per call.
            string[] idsToProcess = CCO.Utilities.GetIdsToProcess(CCO.ErrorLookup, item, itemType);

            // Count() is the LINQ extension on the array and equals its Length; the loop only does
            // work when the item type is ItemType and the request sets implementation_type to
            // polymorphic.
            for (int i = 0; i <= idsToProcess.Count() - 1; i++) {
                string id = idsToProcess[i];

                if (string.Equals(itemType.Name, "ItemType", StringComparison.Ordinal) && string.Equals(GetItemProperty(item, "implementation_type"), "polymorphic", StringComparison.Ordinal)) {
                    string name = GetItemProperty(item, "name");
                    // Reads the stored name and implementation_type of this id so the request
                    // values can be compared with what is already in the database.
                    XmlDocument qResultDom = CCO.GetItem.GetItemByCriteria(itemType.Name, CriteriaType.Id, id, "name, implementation_type");
                    XmlElement inputElement = CCO.XML.GetNotNullResponseItem(qResultDom);
                    string nameFromDb = GetItemProperty(inputElement, "name");
                    // Together with the condition below, the check runs when the stored type is
                    // not yet polymorphic, or is polymorphic under a different name. Example:
                    // stored "Part" non-polymorphic, request polymorphic "Part" → check runs;
                    // stored polymorphic "Part", request "Part" → skipped.
                    string impTypeFromDb = GetItemProperty(inputElement, "implementation_type");

                    // if polymorphic has changed in item
                    // and if polymorphic wasn't changed in database and new name of item type is equal to new name of list
                    //    or if polymorphic was changed in database and new name of item type is equal to new name of list
                    if (!string.Equals(impTypeFromDb, "polymorphic", StringComparison.Ordinal)
                        || (string.Equals(impTypeFromDb, "polymorphic", StringComparison.Ordinal) && !string.Equals(nameFromDb, name, StringComparison.Ordinal))
                        ) {
                        // check if list with new ItemType name already exists
                        XmlDocument result = CCO.GetItem.GetItemByCriteria("List", CriteriaType.Name, name, "id");
                        // if List with new ItemTypeName already exists
                        if (!XML.HasAnyFault(result)) {
                            // Reached when the List lookup returns no fault, meaning a List with
                            // the requested name exists. The fault stops the whole request,
                            // including ids that passed the check earlier in the loop.
                            string strError = String.Concat("List with name ", name, " already exists.");
                            XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, strError);
                            return;
                        }
                    }
                }
            }

            // Passes the already-resolved ids so the implementation works on exactly the set that
            // was checked above.
            UpdateItem_Implementation(itemDom, responseDom, instructions, idsToProcess);
        }

        /// <summary>
        /// Performs the update: global checks and history first, then a per-id loop that resolves
        /// permission, classification and lifecycle changes, builds and runs the UPDATE, and
        /// applies relationships. After the loop come keyed-name rebuild, after-events, unlock,
        /// history and the response. A fault written to responseDom makes it return at once,
        /// leaving ids already processed committed. When versioning applies, the request is
        /// redirected to VersionItem instead.
        /// </summary>
        internal void UpdateItem_Implementation(XmlDocument itemDom, XmlDocument responseDom, UpdateItemInstructions instructions, string[] idsToUpdate) {
            // instructions is required because its flags and Md5Params are read and written
            // throughout; a null responseDom is replaced by a local document so fault writes below
            // always have a target.
            if (instructions == null)
                throw new ArgumentNullException(nameof(instructions));
            if (responseDom == null)
                responseDom = XML.CreateNewXMLDocument();

            XmlElement item = CCO.XML.GetNotNullRequestItem(itemDom);
            ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(item);

            // The unlock request is captured before any processing so the items can be unlocked
            // after all ids are written (see the end of this method).
            bool original_unlock = String.Equals(item.GetAttribute("unlock"), "1", StringComparison.Ordinal);
            // doGetItem decides the response form: a full FillItem result when set, or bare Item
            // elements from UpdateItem_GenerateResult when not.
            bool doGetItem = XML.GetDoGetItemFlag(item);
            // Server events stay enabled unless the request says serverEvents="0"; any other
            // value, including an absent attribute, keeps them on.
            bool serverEvents = !String.Equals(item.GetAttribute("serverEvents"), "0", StringComparison.Ordinal);
            bool permissionIdModified = false;
            InnovatorDatabase innovatorDatabase = InnDatabase;
            // Class-structure related properties in the request are normalised here, before the
            // OnUpdate hook, server events or the SQL builder read them.
            ClassStructure.ConvertProperty_ItemType_class_structure_ForCompatibility(item);
            ClassStructure.ConvertClassSpecificProperty(item, "class_path");
            ClassStructure.ConvertClassSpecificProperty(item, "form_classification");

            // need to check some item types' onUpdate events
            if (itemType.OnUpdate(this.CCO.ServerEvents, itemDom, responseDom)) return;

            // Reached only when OnUpdate returned false; a true result ends the update with
            // whatever the hook wrote into responseDom.
            XML.SetDoGetItemAttribute(CCO.Cache, item);

            // Get old values from DB for recalculation
            var idsToUpdateCriteria = new ItemCriteria(CCO.ErrorLookup, "i.[ID]", idsToUpdate);
            // Starts empty and is filled through ref by GetUpdatedItemsInfo; this id list, not
            // idsToUpdate, is what history and the permission checks work on.
            string[] SQL_ID_in = new string[0];
            // One record per item with its current database values (permission, team, owner,
            // manager, lock holder, state, lifecycle map, classification); the per-id loop
            // iterates these records.
            var updatedInfo = itemType.GetUpdatedItemsInfo(CCO, idsToUpdateCriteria, ref SQL_ID_in);

            // History is notified for every affected id before any row is changed; the matching
            // AfterAction runs once after the loop.
            CCO.History.BeforeAction(HistorableActions.Update, itemType, SQL_ID_in);

            // Update permission is checked for all ids in one call, before any row is touched,
            // unless the instructions ask to ignore permissions.
            if (!instructions.IgnorePermissions)
                CCO.Permissions.CheckPermissions(itemType, SQL_ID_in, PermissionType.can_update);

            PropertyInfo propertyInfo;
            var props = itemType.GetProperties(CCO.Cache);
            // ml_string properties have their request nodes moved to translation nodes here; the
            // SQL builder below skips ml_string entirely, so this move is the only handling they
            // get in this method.
            for (int i = 0, c = props.Count; i < c; i++) {
                propertyInfo = props[i];
                if (propertyInfo.Data_type == InnovatorDataType.ml_string_)
                    I18NHelper.MoveMLPropNdToRequiredTranslationPropNd(item, propertyInfo.Name, props);
            }
            // A deep copy of the request taken before the loop rewrites id and removes
            // where/idlist on the live element. VersionOnUpdate therefore receives the original
            // targeting.
            XmlDocument bulkRequestDoc = CreateXMLDocument();
            bulkRequestDoc.AppendChild(bulkRequestDoc.ImportNode(itemDom.DocumentElement, true));
            // Each record is processed in turn and its UPDATE runs before the next record starts;
            // a throw or fault return part-way leaves earlier ids already written.
            foreach (var info in updatedInfo) {
                string id = info.id;
                // The live request element is pinned to this single id so hooks, relationship
                // processing and error reports see one concrete item instead of a where clause or
                // id list.
                item.SetAttribute("id", id);
                item.RemoveAttribute("where");
                item.RemoveAttribute("idlist");
                this.CCO.ServerEvents.OnBeforeUpdate(itemType, itemDom, id, idsToUpdate, serverEvents);

                #region Retrieve from database individual item info

                // Values as stored before this update; they serve as the baseline for change
                // detection and as defaults when the request leaves a property out.
                string permissionId = info.permission_id;
                string teamId = info.team_id;
                string ownedById = info.owned_by_id;
                string managedById = info.managed_by_id;
                string lockedById = info.locked_by_id;
                string currentState = info.current_state;

                bool isReleased = info.set_is_released;
                bool changePermission = false;
                // Reset per item because the variable is declared outside the loop and would
                // otherwise carry a lifecycle-driven permission change into the next id.
                permissionIdModified = false;
                string futherNewPermId = null;
                // Collects changes of TEAM_ID, OWNED_BY_ID and MANAGED_BY_ID (null for cleared) so
                // permission propagation further down can apply them to related items.
                var headRelationshipsPermUpdates = new Dictionary<string, string>();
                bool classificationChanged = false;
                bool lifeCycleMapChanged = false;
                // Resolved only when the item has a lifecycle map; a null oldLCMapInfo is treated
                // below as "no lifecycle before".
                string oldLCMapId = info.old_default_lcm_id;     // may be null if no lifecycle is attached
                Aras.Server.Core.LCMapInfo oldLCMapInfo = null;
                if (!String.IsNullOrEmpty(oldLCMapId)) {
                    oldLCMapInfo = CCO.Cache.GetLcMapFromCache(oldLCMapId);
                }
                // Throws for the first id not locked by the caller unless AllowUpdateWithoutLock
                // is set; rows written for earlier ids in this loop are not undone here.
                if (!instructions.AllowUpdateWithoutLock && !CCO.LockUnlock.IsLocked(CCO.DB.InnDatabase, CCO.Cache, CCO.Variables, CCO.ErrorLookup, itemType, id, lockedById))
                    throw ItemIsNotLockedException.Create(this.CCO.ErrorLookup, new FailedItemDetails(itemType.Name, CriteriaType.Id, id));

                // A null classification skips the whole classification block, so lifecycle and
                // can-add checks run only when ValidateClassification returns a value.
                string newClassification = itemType.ValidateClassification(CCO, item);
                LCMapInfo newLCMapInfo = itemType.GetDefaultLcMap(CCO.Cache, newClassification);
                #endregion
                #region Check if it is necessary to change classification
                if (newClassification != null) {
                    string oldClassification = info.classification;
                    // Example: no map before and after → false; map A before, none after → true; A
                    // before, A after → false; A before, B after → true.
                    lifeCycleMapChanged = (oldLCMapInfo != null || newLCMapInfo != null)
                                            && (oldLCMapInfo == null || newLCMapInfo == null || oldLCMapInfo.Id != newLCMapInfo.Id);
                    // Changing the lifecycle map is refused unless the item still sits in the old
                    // map's start state; the exception names the classification property and the
                    // requested value.
                    if (lifeCycleMapChanged && oldLCMapInfo != null && oldLCMapInfo.StartStateID != currentState) {
                        throw ServerExceptionFactory.Create(this.CCO.ErrorLookup, typeof(ClassificationCannotBeChangedException)
                            , new FailedItemDetails(itemType.Name, CriteriaType.Id, id
                                , new FailedPropertyDetails[] { new FailedPropertyDetails(CCO.Cache.GetPropertyInfoFromCache(itemType.Id, "classification"), newClassification) }
                                , item)
                            , this.CCO.GetItem);
                    }

                    // Compares the full class name of the requested classification's
                    // class-structure entry with the entry for the stored classification; a
                    // missing stored entry counts as a change.
                    ClassStructureItem oldCSItem = itemType.ClassStructure.Item(newClassification);
                    ClassStructureItem oldLCSItem = itemType.LCMapIDs.classStructure.Item(oldClassification);
                    classificationChanged = oldLCSItem == null || oldCSItem.ClassFullName != oldLCSItem.ClassFullName;
                    // A new map or class is treated like adding the item under the new
                    // classification, so can-add permission for it is checked before the row is
                    // written.
                    if (lifeCycleMapChanged || classificationChanged) {
                        // check "can-add"-type permission for new classification
                        itemType.HasCanAdd(this.CCO.ErrorLookup, this.CCO.GetItem, item, newClassification, true);
                    }

                    // When the new map has a start state whose permission is set, that permission
                    // replaces the item's, and changePermission triggers propagation after the
                    // update.
                    if (lifeCycleMapChanged && newLCMapInfo != null && !String.IsNullOrEmpty(newLCMapInfo.StartStateID)) {
                        // default lifecycle map of classification was changed and we should change lifecycle state as well
                        var lcsInfo = this.CCO.Cache.GetLCSFromCache_New(newLCMapInfo.StartStateID);
                        if (lcsInfo != null && !String.IsNullOrEmpty(lcsInfo.State_permission_id)) {
                            futherNewPermId = lcsInfo.State_permission_id;
                            changePermission = true;
                        }
                    }
                }
                #endregion

                //0.2. Set is_released with setItemState
                if (!itemType.Is_versionable && isReleased) {
                    // Only non-versionable released items get here. A map change clears
                    // isReleased, so history records SetDefaultLifecycle. Otherwise an item
                    // outside its old map's start state is sent back to that start state, taking
                    // the start state's permission when one is defined.
                    if (lifeCycleMapChanged) {
                        isReleased = false;
                    } else {
                        if (oldLCMapInfo != null && oldLCMapInfo.StartStateID != currentState) {
                            lifeCycleMapChanged = true;
                            newLCMapInfo = oldLCMapInfo;
                            // permissionIdModified marks this permission as lifecycle-driven,
                            // which later suppresses the can_change_access check for it.
                            if (newLCMapInfo.StartState.State_permission_id != null) {
                                futherNewPermId = newLCMapInfo.StartState.State_permission_id;
                                permissionIdModified = true;
                                changePermission = true;
                            }
                        }
                    }
                }

                bool relationBehaviorChanged = false;
                UpdatableRelationshipInfo additionalInfoForRelationship = null;
                if (itemType.Is_relationship) {
                    // The cast relies on relationship item types producing
                    // UpdatableRelationshipInfo records; behavior and related_id are read from it.
                    additionalInfoForRelationship = (UpdatableRelationshipInfo)info;
                    string oldBehavior = additionalInfoForRelationship.behavior;
                    string newBehavior = GetItemProperty(item, "behavior");
                    // Example: new behavior "float" or "hard_float" → true; behavior absent or
                    // empty in the request while stored as "float" → true; new "fixed" → false.
                    // The result decides whether related_id floats to the latest version.
                    relationBehaviorChanged = String.Equals(newBehavior, "float", StringComparison.Ordinal)
                        || String.Equals(newBehavior, "hard_float", StringComparison.Ordinal)
                        || (String.IsNullOrEmpty(newBehavior) && (String.Equals(oldBehavior, "float", StringComparison.Ordinal) || String.Equals(oldBehavior, "hard_float", StringComparison.Ordinal)));
                }

                // We have to check if "do-version-on-update" rule is aplyable
                if (instructions.AllowDoVersion && itemType.DoVersionOnUpdate(info, item, this.CCO.XML)) {
                    // The whole request is re-run as a version action using the pre-loop copy; the
                    // new instance is locked when the stored item was locked.
                    VersionOnUpdate(bulkRequestDoc, !String.IsNullOrEmpty(info.locked_by_id), responseDom, idsToUpdate);
                    // Returns at once, so later ids are not processed and the post-loop steps
                    // (keyed names, after-events, unlock, history, response) are skipped;
                    // VersionItem has already filled responseDom.
                    return;
                }

            #region Set permission id and initiate its check

                // Example: stored P1 and request omits permission_id or sends it null/empty → P1
                // is kept; request sends P2 → P2 with changePermission; request sends P1 → P1
                // unchanged.
                if (!changePermission) {
                    futherNewPermId = GetItemProperty(item, "permission_id");
                    if (XML.IsItemPropertyNullInternal(item, "permission_id") || string.IsNullOrEmpty(futherNewPermId)) {
                        futherNewPermId = permissionId;
                    }
                    else {
                        if (String.Compare(futherNewPermId, permissionId, StringComparison.Ordinal) != 0)
                            changePermission = true;
                    }
                }

                // Changing access needs its own permission unless the new permission came from a
                // lifecycle reset or the classification changed, where can-add was checked
                // instead.
                if (!permissionIdModified && changePermission && !classificationChanged)
                    this.CCO.Permissions.CheckPermissions(itemType, SQL_ID_in, PermissionType.can_change_access);
                #endregion

                // Item-type specific pre-update hook; it sees the request after id pinning and
                // permission resolution but before SQL building.
                itemType.BeforeUpdate(instructions, item, info, this.CCO);

                // When the item is itself a RelationshipType or Property, schema changes run now,
                // before its own row is updated, and may rewrite the request (source_id,
                // related_id).
                if (String.Equals(itemType.Name, "RelationshipType", StringComparison.Ordinal))
                    BeforeRelationshipTypeUpdate(item, id);
                else if (String.Equals(itemType.Name, "Property", StringComparison.Ordinal))
                    BeforePropertyUpdate(itemType, item, id, instructions);

                #region Create SQL Query
                // Fresh per item; parameter names double as column names when the SET list is
                // built.
                var parameterCollection = new InnovatorDBCommandParameterCollection();

                //1.1. Remove all props that do not belong to this item type
                ClassStructure.ClearPropsWithWrongClassPath(item, props, itemType.ClassStructure);
                // Holds subquery-valued assignments for floating item references; they are
                // appended to the SET list after the plain parameters.
                ArrayList columnClauses = new ArrayList();
                string sqlClause = null;

                string sqlCommand, updateStatement;

                InnovatorDBCommandParameterCollection alternateParameters;

                //1.3. Build updatable properties list
                for (int i = 0; i <= props.Count - 1; i++) {
                    // Each property of the item type is considered; a property absent from the
                    // request ends up with no parameter, so its column keeps its stored value.
                    propertyInfo = props[i];
                    InnovatorDataType type = propertyInfo.Data_type;
                    string name = propertyInfo.Name;
                    string xpath = propertyInfo.Xpath;
                    bool isRelationshipIdProperty = String.Equals(name, "relationship_id", StringComparison.Ordinal);

                    // The foreign and federated cases fall through to the ml_string continue, so
                    // none of these three types ever becomes a column assignment here.
                    switch (type) {
                        case InnovatorDataType.foreign_:
                        case InnovatorDataType.federated_:

                        case InnovatorDataType.ml_string_: continue;
                    }

                    // Non-updatable properties are skipped, except relationship_id, which is
                    // allowed through so the guard below can refuse a change.
                    if (propertyInfo.Not_Updatable && !isRelationshipIdProperty)
                        continue;
                    var PropertNameIsCorrect = true;

                    //if this element has is_null="0" as well as empty string element then this element is wrong
                    if (item.SelectSingleNode(xpath + "[@is_null='0' and string(.)='']") != null) {
                        // Such a property is skipped entirely: it is neither written nor set to
                        // NULL.
                        PropertNameIsCorrect = false;
                    }
                    if (PropertNameIsCorrect) {
                        sqlClause = null;
                        // Null in the request becomes DB NULL below; the typed branches can also
                        // switch a value to null when it is an empty string.
                        var isNull = XML.IsItemPropertyNullInternal(item, xpath);
                        var isDateNow = false;
                        var date = default(DateTime);
                        var isDouble = false;
                        var d = 0.0;
                        var isDecimal = false;
                        var dc = default(decimal);
                        if (!isNull) {
                            // Item properties take the id of the referenced item, which may be
                            // given as text or as a nested Item; other types take the element
                            // text.
                            if (type == InnovatorDataType.item_) {
                                sqlClause = this.CCO.XML.GetRelId(item, name);
                                if (string.Equals(itemType.Name, "RelationshipType", StringComparison.Ordinal) && isRelationshipIdProperty) {

                                    //we should select relationship element by its id to get value of its relationship_id property
                                    var itemByIdDom = this.CCO.GetItem.GetItemByCriteria(itemType.Name, CriteriaType.Id, id, name);
                                    var itemElem = (XmlElement)itemByIdDom.SelectSingleNode("//Item");
                                    if (itemElem != null) {
                                        var theSameIdId = GetItemProperty(itemElem, name);
                                        if (sqlClause != null && String.Compare(theSameIdId, sqlClause, StringComparison.Ordinal) != 0) {
                                            XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, "relationship_id property cannot be modified");
                                            return;
                                        }
                                    }
                                }
                            }
                            else {
                                sqlClause = GetItemProperty(item, xpath);
                            }
                        }

                        // major_rev is validated against the item type's revision rules and may be
                        // replaced by the validated value.
                        if (String.Equals(name, "major_rev", StringComparison.Ordinal) && sqlClause != null)
                            sqlClause = this.CCO.Utilities.ValidateRevision(itemType, sqlClause);

                        // A relationship update that leaves related_id out keeps the stored
                        // related item, so the column is never blanked by omission.
                        if (sqlClause == null && itemType.Is_relationship && String.Equals(name, "related_id", StringComparison.Ordinal)) {
                            //'RELATED_ID' should be in the relationship by default
                            sqlClause = additionalInfoForRelationship.related_id;
                        }

                        if (type == InnovatorDataType.item_) {
                            //Skip properties that should be done later
                            if (!isNull && sqlClause == null) continue;

                            // permission_id is always written with the resolved value from the
                            // permission step, whatever the request sent for this property.
                            if (String.Equals(name, "permission_id", StringComparison.Ordinal))
                                sqlClause = futherNewPermId;

                            //If item property has name "TEAM_ID" then check for appropriate ACL of current permission_id
                            //! This should be done before update
                            if (String.Equals(name, "team_id", StringComparison.Ordinal) && !string.Equals(sqlClause, teamId, StringComparison.Ordinal))
                                headRelationshipsPermUpdates.Add("TEAM_ID", String.IsNullOrEmpty(sqlClause) ? null : sqlClause);
                            // Each of these entries records a change against the stored value; an
                            // empty new value is recorded as null, meaning the reference is
                            // cleared.
                            if (String.Equals(name, "owned_by_id", StringComparison.Ordinal) && !string.Equals(sqlClause, ownedById, StringComparison.Ordinal))
                                headRelationshipsPermUpdates.Add("OWNED_BY_ID", String.IsNullOrEmpty(sqlClause) ? null : sqlClause);
                            if (String.Equals(name, "managed_by_id", StringComparison.Ordinal) && !string.Equals(sqlClause, managedById, StringComparison.Ordinal))
                                headRelationshipsPermUpdates.Add("MANAGED_BY_ID", String.IsNullOrEmpty(sqlClause) ? null : sqlClause);

                            // An empty item reference becomes NULL.
                            if (String.Compare(sqlClause, "", StringComparison.Ordinal) == 0) {
                                sqlClause = null;
                                isNull = true;
                            }

                            // related_id floats according to relationship behaviour; other item
                            // properties float according to their own property setting.
                            var doFloat = propertyInfo.DoFloatToTheLatestVersion;
                            if (itemType.Is_relationship && String.Equals(name, "related_id", StringComparison.Ordinal))
                                doFloat = relationBehaviorChanged;

                            if (doFloat && !String.IsNullOrEmpty(propertyInfo.Data_source)) {
                                //Element is "Item" type, we should take target "Item" type from "data_source"
                                var itemTypeInfo = propertyInfo.GetDataSourceItemType(this.CCO.Cache);
                                // Instead of the given id, the column is set to a subquery
                                // selecting the current item that shares its config id. Example
                                // for property owner: [ID] from the target table where CONFIG_ID
                                // equals that of @owner and IS_CURRENT=@is_current_owner with "1".
                                if (itemTypeInfo.Is_versionable && !isNull) {
                                    // update reference on version of item by itself
                                    updateStatement = String.Format(CultureInfo.InvariantCulture, "SELECT [ID] FROM {0} WHERE [CONFIG_ID]=(SELECT [CONFIG_ID] FROM {0} WHERE [ID]=@{1}) AND [IS_CURRENT]=@is_current_{1}"
                                                                     , itemTypeInfo.TableName(innovatorDatabase), name);
                                    int j = columnClauses.Add(new InnovatorDBColumnClause(name, updateStatement
                                                                                           , new InnovatorDBCommandParameterCollection()));
                                    ((InnovatorDBColumnClause)columnClauses[j]).SQLClauseParameters.Add("@" + name, InnovatorDataType.item_, sqlClause);
                                    ((InnovatorDBColumnClause)columnClauses[j]).SQLClauseParameters.Add("@is_current_" + name, InnovatorDataType.boolean_, "1");
                                    // Clearing sqlClause (while isNull stays false) means no plain
                                    // @name parameter is created, so the column is set only by the
                                    // subquery.
                                    sqlClause = null;
                                }
                            }
                        }

                        if (sqlClause != null) {
                            // Any value other than "1" is stored as "0"; for example "true"
                            // becomes "0".
                            if (type == InnovatorDataType.boolean_) {
                                if (String.Compare(sqlClause, "1", StringComparison.Ordinal) != 0)
                                    sqlClause = "0";
                            }
                            else if (type == InnovatorDataType.color_) {
                                //nothing to do ?
                            }
                            else if (type == InnovatorDataType.color_list_) {
                                if (String.Compare(sqlClause, "", StringComparison.Ordinal) == 0) {
                                    sqlClause = null;
                                    isNull = true;
                                }
                            }
                            else if (type == InnovatorDataType.date_) {
                                // isDateNow is set for every date value, so the date variable (not
                                // the text) becomes the parameter value unless the property is
                                // null.
                                isDateNow = true;
                                if (String.Compare(sqlClause, "", StringComparison.Ordinal) == 0) {
                                    sqlClause = null;
                                    date = new DateTime();
                                    isNull = true;
                                }
                                else if (String.Compare(sqlClause, "__now()", StringComparison.Ordinal) == 0) {
                                    // The literal __now() means the current UTC time on the
                                    // server.
                                    date = DateTime.UtcNow;
                                }
                                else {
                                    if (!isNull)
                                        date = this.CCO.Utilities.ParseDate(itemType, item, id, name, sqlClause);
                                }

                            }
                            else if (type == InnovatorDataType.decimal_) {
                                // Parsed with the invariant culture: "12.50" becomes 12.50; text
                                // that cannot be parsed throws PropertyValueFormatException and
                                // out-of-range text throws PropertyValueOverflowException.
                                if (String.Compare(sqlClause, "", StringComparison.Ordinal) == 0) {
                                    sqlClause = null;
                                    isNull = true;
                                }
                                else {
                                    try {
                                        dc = Convert.ToDecimal(sqlClause, NumberFormatInfo.InvariantInfo);
                                        isDecimal = true;
                                    }
                                    catch (FormatException e) {
                                        // value does not match format N:n
                                        throw ServerExceptionFactory.Create(this.CCO.ErrorLookup, typeof(PropertyValueFormatException), itemType.Name, id,
                                            this.CCO.Cache.GetPropertyInfoFromCache(itemType.Id, name), sqlClause, item, e, this.CCO.GetItem);
                                    }
                                    catch (OverflowException e) {
                                        // value does not match overall size N
                                        throw ServerExceptionFactory.Create(this.CCO.ErrorLookup, typeof(PropertyValueOverflowException), itemType.Name, id,
                                            this.CCO.Cache.GetPropertyInfoFromCache(itemType.Id, name), sqlClause, item, e, this.CCO.GetItem);
                                    }
                                }
                            }
                            else if (type == InnovatorDataType.filter_list_) {
                                if (String.Compare(sqlClause, "", StringComparison.Ordinal) == 0) {
                                    sqlClause = null;
                                    isNull = true;
                                }
                            }
                            else if (type == InnovatorDataType.float_) {
                                // Same treatment as decimal but parsed to double; the double, not
                                // the text, becomes the parameter value.
                                if (String.Compare(sqlClause, "", StringComparison.Ordinal) == 0) {
                                    sqlClause = null;
                                    isNull = true;
                                }
                                else {
                                    try {
                                        d = Convert.ToDouble(sqlClause, NumberFormatInfo.InvariantInfo);
                                        isDouble = true;
                                    }
                                    catch (FormatException e) {
                                        // value does not match format M
                                        throw ServerExceptionFactory.Create(this.CCO.ErrorLookup, typeof(PropertyValueFormatException), itemType.Name, id,
                                            this.CCO.Cache.GetPropertyInfoFromCache(itemType.Id, name), sqlClause, item, e, this.CCO.GetItem);
                                    }
                                    catch (OverflowException e) {
                                        // value does not match overall size M
                                        throw ServerExceptionFactory.Create(this.CCO.ErrorLookup, typeof(PropertyValueOverflowException), itemType.Name, id,
                                            this.CCO.Cache.GetPropertyInfoFromCache(itemType.Id, name), sqlClause, item, e, this.CCO.GetItem);
                                    }
                                }
                            }
                            else if (type == InnovatorDataType.formatted_text_) {
                                //nothing to do ?
                            }
                            else if (type == InnovatorDataType.image_) {
                                if (String.Compare(sqlClause, "", StringComparison.Ordinal) == 0) {
                                    sqlClause = null;
                                    isNull = true;
                                }
                            }
                            else if (type == InnovatorDataType.integer_) {
                                // Integers are only validated: "3000000000" overflows Int32 and
                                // throws, while a valid value is still sent as the original
                                // string.
                                if (String.Compare(sqlClause, "", StringComparison.Ordinal) == 0) {
                                    sqlClause = null;
                                    isNull = true;
                                }
                                else {
                                    try {
                                        Convert.ToInt32(sqlClause, NumberFormatInfo.InvariantInfo);
                                    }
                                    catch (FormatException e) {
                                        // value does not match format N:0
                                        throw ServerExceptionFactory.Create(this.CCO.ErrorLookup, typeof(PropertyValueFormatException), itemType.Name, id,
                                            this.CCO.Cache.GetPropertyInfoFromCache(itemType.Id, name), sqlClause, item, e, this.CCO.GetItem);
                                    }
                                    catch (OverflowException e) {
                                        // value does not match overall size N
                                        throw ServerExceptionFactory.Create(this.CCO.ErrorLookup, typeof(PropertyValueOverflowException), itemType.Name, id,
                                            this.CCO.Cache.GetPropertyInfoFromCache(itemType.Id, name), sqlClause, item, e, this.CCO.GetItem);
                                    }
                                }
                            }
                            else if (type == InnovatorDataType.list_) {
                                // A non-empty behavior must match the allowed set; a mismatch
                                // writes a fault and returns, leaving earlier ids already updated.
                                // An empty behavior is written as an empty string, not NULL.
                                if (String.Equals(name, "behavior", StringComparison.Ordinal) && String.Compare(sqlClause, "", StringComparison.Ordinal) != 0) {
                                    //update relationship type behavior
                                    //testing it to be restricted to appropriate other values from possible set
                                    if (!Constants.PossibleRelationshipBehaviors.IsMatch(sqlClause)) {
                                        string error = this.CCO.ErrorLookup.Lookup("UpdateItemEx_BehaviorPropInvalid", itemType.Name);
                                        XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, error,
                                            "UpdateItem: UpdateItemEx: Wrong behavior is specified for " + itemType.Name + ".behavior : \"" + sqlClause + "\"");
                                        return;
                                    }
                                }
                                else if (!String.Equals(name, "behavior", StringComparison.Ordinal) && String.Compare(sqlClause, "", StringComparison.Ordinal) == 0) {
                                    sqlClause = null;
                                    isNull = true;
                                }
                            }
                            else if (type == InnovatorDataType.md5_) {
                                if (String.Compare(sqlClause, "", StringComparison.Ordinal) == 0) {
                                    sqlClause = null;
                                    isNull = true;
                                }
                            }
                            else if (type == InnovatorDataType.sequence_) {
                                // Sequence values are never written by an update.
                                sqlClause = null;
                            }
                            else if (type == InnovatorDataType.string_) {
                                // String values must satisfy the property's pattern;
                                // TestForPatternMistmatch is called for that check.
                                Utilities.TestForPatternMistmatch(CCO.ErrorLookup, itemType, propertyInfo, sqlClause);
                            }
                            else if (type == InnovatorDataType.text_) {
                            }
                            else if (type == InnovatorDataType.mv_list_) {
                                // An mv_list is null only when its text is empty and it has no
                                // nested Item children; otherwise the list converts the property
                                // element to its stored form.
                                XmlNodeList nodesList = item.SelectNodes(xpath + "/Item");
                                if (String.Compare(sqlClause, "", StringComparison.Ordinal) == 0 && nodesList.Count == 0) {
                                    sqlClause = null;
                                    isNull = true;
                                }
                                else {
                                    var list = this.CCO.Cache.GetListFromCache(propertyInfo.Data_source, CriteriaType.Id);
                                    sqlClause = list.MVList.ConvertToSaveInDB(propertyInfo.XmlElement(item, false), CCO);
                                }
                            }

                            else {
                                //Unknown data type
                            }

                        }

                        // Value precedence: NULL, then the date, the double, the decimal, then the
                        // text. When none applies (sqlClause cleared, not null), no parameter is
                        // added and the column is left as it is.
                        var isNeedExecuteCommand = true;
                        object value = DBNull.Value;

                        if (isNull) {
                            value = DBNull.Value;
                        }
                        else if (isDateNow) {
                            value = date;
                        }
                        else if (isDouble) {
                            value = d;
                        }
                        else if (isDecimal) {
                            value = dc;
                        }
                        else if (sqlClause != null) {
                            value = sqlClause;
                        }
                        else
                            isNeedExecuteCommand = false;

                        if (isNeedExecuteCommand) {
                            var parameterName = "@" + name;
                            // The parameter is named after the property; the SET builder later
                            // strips "@" to get the column name.
                            parameterCollection.Add(parameterName, type).Value = value;
                        }
                    }
                }

                // instance_data is excluded from the row update.
                var instanceDataParameter = parameterCollection["@instance_data"];
                if (instanceDataParameter != null) {
                    //<Item type="ItemType" id="..."><instance_data>InnovatorShadowTables.insert_data</instance_data></Item>
                    //means we want to change instance_data only for all tables 
                    //so, we have to remove appropriate command parameter from query
                    parameterCollection.Remove(instanceDataParameter);
                }

                //Set 'modified_on' in any case
                parameterCollection.Add("@modified_on", InnovatorDataType.date_, DateTime.UtcNow);
                //Set 'modified_by' in any case
                //if 'modified_by' was in input XML then it will be overriden here
                parameterCollection.Add("@modified_by_id", InnovatorDataType.item_, this.CCO.Variables.GetUserID());

                // if is of neev to check property.data_type multi language
                if (String.Equals(itemType.Name, "Property", StringComparison.Ordinal)
                    && parameterCollection["@data_type"] != null
                    && String.Compare(Conversions.ToString(parameterCollection["@data_type"].Value), "ml_string", StringComparison.Ordinal) == 0) {
                    // When a Property's data type is being set to ml_string, I18NHelper adjusts
                    // the collected parameters before the statement is built.
                    I18NHelper.HandleUnchangebleProps(parameterCollection);
                }

                // An oldId attribute marks the item as derived from another item; release_date is
                // never copied in that case.
                string oldId = item.GetAttribute("oldId");
                if (oldId.Length > 0) {
                    if (parameterCollection["@release_date"] != null) {
                        parameterCollection.Remove(parameterCollection["@release_date"]);
                    }
                }

                // Effective date rules apply only when the update sets effective_date (as a value
                // or NULL).
                var effectiveDateParameter = parameterCollection["@effective_date"];
                if (effectiveDateParameter != null) {
                    var newEffectiveDateIsNotNull = false;
                    var newEffectiveDateUtc = default(DateTime);
                    if (!Information.IsDBNull(effectiveDateParameter.Value)) {
                        newEffectiveDateUtc = Aras.VisualBasic.CompilerServices.Conversions.ToDate(effectiveDateParameter.Value);
                        newEffectiveDateIsNotNull = true;
                    }
                    else {
                        newEffectiveDateIsNotNull = false;
                    }
                    if (oldId.Length > 0) {
                        // Reads the revision and effective date of the item named by oldId so they
                        // can be compared with what this update sets.
                        sqlCommand = "SELECT [major_rev], \r\n       [effective_date] \r\nFROM   " + innovatorDatabase.GetTableName(itemType.Instance_data) + "\r\nWHERE  [id] = @id ";
                        alternateParameters = new InnovatorDBCommandParameterCollection();
                        alternateParameters.Add("@id", InnovatorDataType.item_, oldId);
                        var sourceItemInfo = innovatorDatabase.ExecuteSelectCommand(sqlCommand, alternateParameters);

                        string sourceMajorRev = null;
                        var sourceEffectiveDateUtc = default(DateTime);
                        var hasNotNullSourceEffectiveDate = false;
                        // A missing source item writes a fault and returns, leaving earlier ids
                        // written.
                        if (sourceItemInfo.Eof) {
                            var error = this.CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", itemType.Name);
                            XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, error
                                , "UpdateItem: UpdateItemEx: " + itemType.Name + " not found");
                            return;
                        }
                        sourceMajorRev = Conversions.ToString(sourceItemInfo["major_rev", ""]);
                        hasNotNullSourceEffectiveDate = !sourceItemInfo.IsNull("effective_date");
                        if (hasNotNullSourceEffectiveDate) {
                            sourceEffectiveDateUtc = Conversions.ToDate(sourceItemInfo["effective_date"]);
                            // Milliseconds are dropped so the comparison works at whole seconds: a
                            // stored time ending .357 becomes the same second with .000.
                            sourceEffectiveDateUtc = sourceEffectiveDateUtc.AddMilliseconds(-sourceEffectiveDateUtc.Millisecond);
                        }

                        string newMajorRev = null;
                        var majorRevParameter = parameterCollection["@major_rev"];
                        if (majorRevParameter != null && !Information.IsDBNull(majorRevParameter.Value))
                            newMajorRev = Conversions.ToString(majorRevParameter.Value);

                        var ignoreEffectiveDate = false;
                        // Example: source rev A, new rev B, both effective dates null, or both
                        // equal to the second → parameter removed, so effective_date keeps its
                        // stored value. Same revision or a changed date → the released-state
                        // validation below runs.
                        if (string.Compare(newMajorRev, sourceMajorRev, StringComparison.Ordinal) != 0
                            && ((!hasNotNullSourceEffectiveDate && !newEffectiveDateIsNotNull)
                                 || (hasNotNullSourceEffectiveDate && newEffectiveDateIsNotNull && sourceEffectiveDateUtc == newEffectiveDateUtc))) {
                            //Revision has been changed and effective_date is not changed then effective_date should not be copied.
                            parameterCollection.Remove(effectiveDateParameter);
                            ignoreEffectiveDate = false;
                        }
                        else {
                            ignoreEffectiveDate = true;
                        }

                        if (ignoreEffectiveDate) {
                            // Reads is_released of the target row, with NULL treated as '0'
                            // through the database's null function.
                            sqlCommand = String.Format(CultureInfo.InvariantCulture, "SELECT {0}([is_released], '0') AS [is_released] FROM {1} WHERE id=@id"
                                , innovatorDatabase.sqlNull(), innovatorDatabase.GetTableName(itemType.Instance_data));
                            alternateParameters = new InnovatorDBCommandParameterCollection();
                            alternateParameters.Add("@id", InnovatorDataType.item_, id);
                            var targetItemInfo = innovatorDatabase.ExecuteSelectCommand(sqlCommand, alternateParameters);
                            if (targetItemInfo.Eof) {
                                string strError = this.CCO.ErrorLookup.Lookup("UpdateItemEx_SpecificItemTypeGetFailed", itemType.Name);
                                XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, strError);
                                return;
                            }
                            else {
                                // For a released target, a null effective date becomes the current
                                // UTC time and a date before today (UTC) is refused with
                                // InvalidEffectiveDateValueException.
                                if (String.Compare(Conversions.ToString(targetItemInfo["is_released"]), "1", StringComparison.Ordinal) == 0) {
                                    // target item is released

                                    #region validate effective date
                                    if (!newEffectiveDateIsNotNull) {
                                        effectiveDateParameter.Value = DateTime.UtcNow;
                                    }
                                    else if (newEffectiveDateUtc < System.DateTime.UtcNow.Date) {
                                        throw InvalidEffectiveDateValueException.Create(this.CCO.ErrorLookup, this.CCO.Cache
                                            , InvalidEffectiveDateValueException.FailureReason.LessThanToday, newEffectiveDateUtc, new FailedItemDetails(item));
                                    }
                                    #endregion
                                }
                            }
                        }

                    }
                    else if (isReleased) {
                        // Without oldId, a released item gets its effective date checked against
                        // today and its release date before the write.
                        VerifyIsReleasedConditions(CCO.ErrorLookup, itemType, item, id, newEffectiveDateUtc, newEffectiveDateIsNotNull);
                    }
                }
                //Create common part of query
                sqlCommand = "UPDATE " + InnDatabase.GetTableName(itemType.Instance_data) + " SET";
                // Builds "UPDATE table SET a=@a, b=@b …"; useComma puts a comma before every entry
                // after the first. Example: @name and @modified_on give " name=@name,
                // modified_on=@modified_on".
                bool useComma = false;
                for (int i = 0; i <= parameterCollection.Count - 1; i++) {
                    if (useComma) {
                        sqlCommand = sqlCommand + ",";
                    }
                    useComma = true;
                    sqlCommand += string.Format(CultureInfo.InvariantCulture, " {0}={1}", parameterCollection[i].Name.Substring(1), parameterCollection[i].Name);
                }

                // Subquery assignments come after the plain ones. Their parameters are added to
                // the collection only after the SET list is built, so they never appear as columns
                // themselves.
                foreach (InnovatorDBColumnClause innovatorDBColumnClause in columnClauses) {
                    if (useComma) {
                        sqlCommand = sqlCommand + ",";
                    }
                    useComma = true;
                    sqlCommand += string.Format(CultureInfo.InvariantCulture, " {0}=({1})", innovatorDBColumnClause.ColumnName, innovatorDBColumnClause.SQLClause);
                    for (int j = 0; j <= innovatorDBColumnClause.SQLClauseParameters.Count - 1; j++) {
                        InnovatorDBCommandParameter innovatorDBCommandParameter = innovatorDBColumnClause.SQLClauseParameters[j];
                        parameterCollection.Add(innovatorDBCommandParameter.Name, innovatorDBCommandParameter.DataType, innovatorDBCommandParameter.Value);
                    }
                }

                // @id is added after the SET loop for the same reason: it must be a WHERE
                // parameter only, not an assignment.
                sqlCommand = sqlCommand + " WHERE [id]=@id";

                parameterCollection.Add("@id", InnovatorDataType.item_, id);
                #endregion

                // apply changes
                var exceptionNormalizer = new ExceptionNormalizer(id, itemType, CCO, item);
                // The statement runs with an ExceptionNormalizer built from this id, item type and
                // request item.
                InnDatabase.ExecuteSQL(sqlCommand, parameterCollection, exceptionNormalizer);

                // The cached copy of this item is dropped so later reads in this request see the
                // new row.
                this.CCO.Cache.ClearCachedItemInternal(itemType.Name, id);

                // A copy is used so child Items can be marked without altering the request
                // element; relationship items without their own doGetItem are set to "0" when the
                // parent response is not a full get.
                var clonedItem = (XmlElement)item.CloneNode(true);

                if (!doGetItem) {
                    // getItem processing for each relationship item with does not have attribute doGetItem=1 
                    var relationshipItems = clonedItem.SelectNodes("Relationships/Item[not(@doGetItem)]") as IEnumerable;
                    if (relationshipItems != null)
                        foreach (XmlElement relationshipItem in relationshipItems) {
                            relationshipItem.SetAttribute("doGetItem", "0");
                        }
                }

                // Nested relationship actions run after the parent row is written; a fault from
                // them ends the method, skipping the remaining ids and the post-loop steps.
                this.CCO.ApplyItem.ApplyItemRelationships(clonedItem, responseDom);
                if (XML.HasAnyFault(responseDom))
                    return;

                // update permissions recursively
                if (changePermission || headRelationshipsPermUpdates.Count > 0)
                    this.CCO.Permissions.UpdateRelationshipsPerms(this.CCO.Cache, this.CCO.ErrorLookup, this.InnDatabase, itemType.Id, new string[] { id }, futherNewPermId, true, headRelationshipsPermUpdates);

                // Runs the post-update part of a Property change: cache clearing, keyed-name
                // rebuild and MD5 protection.
                if (String.Equals(itemType.Name, "Property", StringComparison.Ordinal))
                    AfterPropertyUpdate(CCO.Cache, innovatorDatabase, itemType, id, instructions);

                if (lifeCycleMapChanged) {
                    //1.7. Set lifecycle state
                    #region Set item state and call history

                    var newLCMapId = "";
                    string newLCMapLCSId = null;

                    if (newLCMapInfo != null) {
                        newLCMapId = newLCMapInfo.StartStateID;
                        newLCMapLCSId = newLCMapInfo.Id;
                    }
                    HistorableActions action = HistorableActions.Add;  // have to initialize

                    // A released item sent back to its start state is logged as
                    // ResetLifeCycleState; every other map change as SetDefaultLifecycle.
                    if (isReleased)
                        action = HistorableActions.ResetLifeCycleState;
                    else
                        action = HistorableActions.SetDefaultLifecycle;

                    this.CCO.History.BeforeAction(action, itemType, id);

                    // The state is set after the row update, so SetItemState works on the stored
                    // new classification and permission.
                    this.CCO.LifeCycle.SetItemState(itemType, new string[] { id }, null, newLCMapId, new SetItemStateInstructions());

                    History.ActionCommentParams actionCommentParams = CCO.LifeCycle.GetActionParams4History(action, currentState, newLCMapId, oldLCMapId, newLCMapLCSId);
                    this.CCO.History.AfterAction(action, itemType, id, actionCommentParams);

                    #endregion
                }
            }


            // Keyed names are rebuilt once for all ids after the loop, so they reflect every
            // property written above.
            this.CCO.Utilities.RebuildKeyedName(this.CCO.Cache, innovatorDatabase, itemType, idsToUpdate);

            this.CCO.ServerEvents.OnAfterUpdate(itemType, this.CCO.Cache, this.CCO.GetItem, idsToUpdate, serverEvents);

            // Unlocks all ids only when the request asked for it with unlock="1".
            if (original_unlock) //Unlock item if necessary
                this.CCO.LockUnlock.UnlockItems(this.CCO.DB.InnDatabase, this.CCO.XML, this.CCO.Cache, this.CCO.Variables, this.CCO.ErrorLookup, this.CCO.ServerEvents, this.CCO.DeleteItem, itemType, idsToUpdate);

            this.CCO.History.AfterAction(HistorableActions.Update, itemType, idsToUpdate);
            // Without doGetItem the response lists bare Item elements; otherwise it is cleared and
            // refilled with the full items, then ordered to match idsToUpdate.
            if (!doGetItem)
                UpdateItem_GenerateResult(itemType, idsToUpdate, responseDom);
            else {
                responseDom.RemoveAll();
                this.CCO.GetItem.FillItem(itemType, idsToUpdate, null,
                    serverEvents ? "1" : "0",
                    null, null, null,
                    responseDom);
                Utilities.OrderResult(itemType, idsToUpdate, responseDom);
            }

            #region Call plugin's RefreshCache
            // Final item-type hook, run after the response is built.
            itemType.AfterUpdate(idsToUpdate, innovatorDatabase, this.CCO.ErrorLookup, this.CCO.Cache);
            #endregion
        }

        /// <summary>
        /// Sends the request through VersionItem as a version action. A fault is raised as an
        /// exception so the caller's early return never hands back the VersionItem fault as an
        /// update result.
        /// </summary>
        private void VersionOnUpdate(XmlDocument inDom, bool lockNewInstanceOnVersion, XmlDocument responseDom, string[] idsToProcess) {
            XmlElement item = CCO.XML.GetNotNullRequestItem(inDom);
            item.SetAttribute("action", "version");

            VersionItemOptions options = new VersionItemOptions() { LockNewInstanceOnVersion = lockNewInstanceOnVersion };
            CCO.VersionItem.VersionItem(inDom, options, responseDom, idsToProcess);

            // because VersionItem should not return standard response "Item action="UpdateItem" type="..." typeId="..."..."
            if (XML.HasAnyFault(responseDom))
                throw new InnovatorServerException(responseDom);
        }


        /// <summary>
        /// Checks the new effective date of a released item against stored values: a NULL new date
        /// throws NotImplementedException. Without a release date, a date before today (UTC) throws
        /// LessThanToday. With a release date, a date that differs from the stored one and is
        /// earlier than the release date throws LessThanReleaseDate. Stored values are compared at
        /// whole seconds.
        /// </summary>
        private void VerifyIsReleasedConditions(ErrorLookup errorLookup, ItemTypeInfo itemType, XmlElement item, string itemId, DateTime newEffectiveDateUtc, bool newEffectiveDateIsNotNull) {
            var itemInfo = DB.GetItemInfoFromDatabase(this.InnDatabase, errorLookup, itemType
                                            , new string[] { "release_date", "effective_date" }, new ItemCriteria(errorLookup, "id", new String[] { itemId }));
            var relDateIsNull = itemInfo.IsNull("release_date");
            var itemEffDate = Conversions.ToDate(itemInfo["effective_date", null]);
            itemEffDate = itemEffDate.AddMilliseconds(-itemEffDate.Millisecond);

            if (!newEffectiveDateIsNotNull)
                throw new NotImplementedException("Item is in \"is_released\" state and new effective_date value is NULL");

            var isDateValid = false;
            var failureReason = InvalidEffectiveDateValueException.FailureReason.LessThanReleaseDate;

            if (relDateIsNull) {
                if (newEffectiveDateUtc < System.DateTime.UtcNow.Date) {
                    isDateValid = true;
                    failureReason = InvalidEffectiveDateValueException.FailureReason.LessThanToday;
                }
            }
            else {
                var relDateUtc = Conversions.ToDate(itemInfo["release_date"]);
                relDateUtc = relDateUtc.AddMilliseconds(-relDateUtc.Millisecond);
                if (newEffectiveDateUtc != itemEffDate && newEffectiveDateUtc < relDateUtc) {
                    isDateValid = true;
                    failureReason = InvalidEffectiveDateValueException.FailureReason.LessThanReleaseDate;
                }
            }

            // A true isDateValid, set by either branch above, leads to the exception with the
            // reason chosen there.
            if (isDateValid) {
                var exception = InvalidEffectiveDateValueException.Create(errorLookup, this.CCO.Cache
                    , failureReason, newEffectiveDateUtc, new FailedItemDetails(item));
                throw exception;
            }

        }

        /// <summary>
        /// Builds the short response: one Item element per id, in list order, with only type and
        /// id; MakeBordersInternal supplies the node they are appended to.
        /// </summary>
        private void UpdateItem_GenerateResult(ItemTypeInfo itemType, IList<string> idlist, XmlDocument responseDom) {
            if (responseDom == null)
                responseDom = CreateXMLDocument();

            var resultNode = CCProxy.MakeBordersInternal(responseDom);
            for (int i = 0; i <= idlist.Count - 1; i++) {
                XmlElement itemElem = responseDom.CreateElement("Item");
                resultNode.AppendChild(itemElem);
                itemElem.SetAttribute("type", itemType.Name);
                itemElem.SetAttribute("id", idlist[i]);
            }
        }

        /// <summary>
        /// For Property items only, fills paramList with the owning table name ([0]) and the
        /// property name ([1], the new name when the request gives one). [2] becomes false when the
        /// type leaves md5 and true when it becomes md5, and stays as it was otherwise.
        /// BeforePropertyUpdate and AfterPropertyUpdate read these three slots.
        /// </summary>
        private void SetMd5Permission(ItemTypeInfo itemType, XmlNode item, string propertyId, ref object[] paramList) {
            if (!String.Equals(itemType.Name, "Property", StringComparison.Ordinal))
                return;

            var db = this.InnDatabase;
            var selectStr = @"
SELECT pt.data_type     data_type, 
       pt.data_source   data_source, 
       pt.name          name, 
       it.instance_data tableName 
FROM   " + db.GetTableName("PROPERTY") + @" pt, 
       " + db.GetTableName("ITEMTYPE") + @" it 
WHERE  pt.id = @id 
       AND it.id = pt.source_id ";

            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, propertyId);

            // One query returns the property's stored data type and name plus the instance table
            // of the ItemType that owns it.
            var selectResult = db.ExecuteSelectCommand(selectStr, parameters);

            var origDataType = DataTypesConverter.StringToInnDataTypes(
                Conversions.ToString(selectResult["data_type", ""]));
            var origTableName = Conversions.ToString(selectResult["tableName"]);
            var newDataType = DataTypesConverter.StringToInnDataTypes(GetItemProperty(item, "data_type"));
            paramList[0] = origTableName;

            string newPropName = GetItemProperty(item, "name");
            if (string.IsNullOrEmpty(newPropName))
                paramList[1] = Conversions.ToString(selectResult["name"]);
            else
                paramList[1] = newPropName;

            if (origDataType == InnovatorDataType.md5_
                && newDataType != InnovatorDataType.md5_) {
                //means we remove property which value MD5          
                paramList[2] = false;
            }
            else if (newDataType == InnovatorDataType.md5_
                && origDataType != InnovatorDataType.md5_) {
                //means we add MD5 property
                paramList[2] = true;
            }
        }

        /// <summary>
        /// When an old target id is present and the table has a foreign key on related_id, builds a
        /// DROP of that key and an ADD of the same key pointing at the old target's table. Both go
        /// to ExecuteDDL, the ADD by reference.
        /// </summary>
        private void AlterConstraintIfRequired(string oldPropertyValue, string oldTableName) {
            if (!String.IsNullOrEmpty(oldPropertyValue)) {
                var db = this.InnDatabase;
                string existentFKName = db.GetExistentFKName(oldTableName, "related_id");
                string itemTypeTableName = InnDatabase.GetTableName("ITEMTYPE");

                if (!String.IsNullOrEmpty(existentFKName)) {
                    string sqlQuery = @" SELECT instance_data  FROM " + itemTypeTableName + @" WHERE id = @id";
                    var parameters = new InnovatorDBCommandParameterCollection();
                    parameters.Add("@id", InnovatorDataType.item_, oldPropertyValue);
                    InnovatorDataSet result = db.ExecuteSelectCommand(sqlQuery, parameters);
                    string sourceTargetTable = db.GetTableName(Conversions.ToString(result["instance_data"]));

                    sqlQuery = "ALTER TABLE " + db.GetTableName(oldTableName)
                             + " DROP CONSTRAINT " + existentFKName;

                    string errDop = " ALTER TABLE " + db.GetTableName(oldTableName) +
                                      " ADD CONSTRAINT " + existentFKName +
                                      " FOREIGN KEY (related_id) REFERENCES " +
                                      sourceTargetTable + "(id)";

                    db.ExecuteDDL(sqlQuery, ref errDop);
                }
            }
        }

        /// <summary>
        /// Returns the instance table name stored for an ItemType id; an unknown id throws
        /// ItemNotFoundException.
        /// </summary>
        private string GetInstanceData(string itemTypeId) {
            var db = this.InnDatabase;
            var itemTypeTableName = InnDatabase.GetTableName("ITEMTYPE");

            string sqlQuery = @" SELECT instance_data  FROM " + itemTypeTableName + @" WHERE id = @id";
            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, itemTypeId);
            InnovatorDataSet result = db.ExecuteSelectCommand(sqlQuery, parameters);

            if (result.Eof)
                throw ItemNotFoundException.Create(CCO.ErrorLookup, new FailedItemDetails("ItemType", CriteriaType.Id, itemTypeId));

            return Conversions.ToString(result["instance_data"]);
        }

        /// <summary>
        /// Applies a RelationshipType change to the schema. New source and related ids come from
        /// the request (is_null gives "", absent keeps the stored value) and are written back into
        /// the request. For each changed side the existing key is dropped, rows are checked against
        /// the new target, a key is added and data_source and the RelationshipType row are updated.
        /// A rename moves the relationship table. The ItemType cache is cleared when anything
        /// changed.
        /// </summary>
        [SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
        private void BeforeRelationshipTypeUpdate(XmlElement item, string itemId) {
            var error = XML.CreateNewXMLDocument();

            var itemTypeTableName = InnDatabase.GetTableName("ITEMTYPE");
            var relationshipTypeTableName = InnDatabase.GetTableName("RELATIONSHIPTYPE");
            var db = this.InnDatabase;
            // Loads the relationship ItemType's name, table and id together with the
            // RelationshipType's current source and related ids.
            string sqlQuery = @" SELECT it.name name, it.instance_data instance_data, it.id itID,         rt.source_id source_id, rt.related_id related_id" + @"  FROM " + itemTypeTableName + @" it, " + relationshipTypeTableName + @" rt" + @"  WHERE rt.id=@id AND it.id=rt.relationship_id";

            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, itemId);
            var queryResult = db.ExecuteSelectCommand(sqlQuery, parameters);

            var relName = Conversions.ToString(queryResult["name"]);
            var tableName = Conversions.ToString(queryResult["instance_data"]);
            var relationshipTypeId = Conversions.ToString(queryResult["itID"]);
            var oldSourceId = Conversions.ToString(queryResult["source_id", ""]);
            var oldRelatedId = Conversions.ToString(queryResult["related_id", ""]);

            string newSourceId = null;
            // Example: is_null on source_id → "" (cleared); a given id → that id; element absent
            // (no rel id) → stored id kept.
            if (XML.IsItemPropertyNullInternal(item, "source_id")) {
                newSourceId = "";
            }
            else {
                newSourceId = CCO.XML.GetRelId(item, "source_id");
                if (newSourceId == null)
                    newSourceId = oldSourceId;
            }
            // The resolved value is written into the request so the later row UPDATE stores the
            // same value used for the schema changes here.
            XML.SetItemProperty(item, "source_id", newSourceId);

            string newRelatedId = null;
            if (XML.IsItemPropertyNullInternal(item, "related_id")) {
                newRelatedId = "";
            }
            else {
                newRelatedId = CCO.XML.GetRelId(item, "related_id");
                if (newRelatedId == null)
                    newRelatedId = oldRelatedId;
            }
            XML.SetItemProperty(item, "related_id", newRelatedId);

            var targetTableName = "";
            var needClearCache = false;
            int countReferencedItems = 0;

            #region source
            if (!String.Equals(newSourceId, oldSourceId, StringComparison.Ordinal)) {
                AlterConstraintIfRequired(oldSourceId, tableName);

                if (!String.IsNullOrEmpty(newSourceId)) {
                    targetTableName = GetInstanceData(newSourceId);

                    // Counts relationship rows whose source_id matches no row of the new source
                    // table. Because of the LEFT JOIN, a NULL source_id also counts; any count
                    // above 0 refuses the change.
                    sqlQuery = @" SELECT COUNT(*)  FROM (SELECT s.id FROM " + InnDatabase.GetTableName(tableName) + @" f " + " LEFT OUTER JOIN " + InnDatabase.GetTableName(targetTableName) +
                               @" s ON f.source_id = s.id) o " + @" WHERE id IS NULL ";
                    queryResult = db.ExecuteSelectCommand(sqlQuery);
                    countReferencedItems = Conversions.ToInteger(queryResult[0]);

                    if (countReferencedItems > 0) {
                        var strError = CCO.ErrorLookup.Lookup("BeforeRelationshipTypeUpdate_OldDataSourceUsed", relName);
                        XML.SetErrorMessage(error, FaultCodes.Aras_GeneralServerFault, strError, "UpdateItem: BeforeRelationshipTypeUpdate: There are items of type " + relName + " which use old source_id data_source");
                        throw new InnovatorServerException(error);
                    }

                    // The key to the new source table is added only after every row has been shown
                    // to match it.
                    AddConstraint(db, tableName, targetTableName, "source_id");
                }
                // The source_id property's data_source is updated directly in the database so it
                // agrees with the new source.
                UpdateDataSourceForProperty(CCO, relationshipTypeId, "source_id", newSourceId, true);

                sqlQuery = " UPDATE " + relationshipTypeTableName + " SET source_id=@source_id " + @" WHERE id=@id";
                parameters.Clear();
                parameters.Add("@id", InnovatorDataType.item_, itemId);
                // An empty new source is stored as NULL.
                if (String.Compare(newSourceId, "", StringComparison.Ordinal) == 0)
                    parameters.Add("@source_id", InnovatorDataType.item_, null);
                else
                    parameters.Add("@source_id", InnovatorDataType.item_, newSourceId);

                db.ExecuteSQL(sqlQuery, parameters);

                // With no source left, the relationship type needs a hidden item-typed source_type
                // property whose data source is the ItemType item type; it is added only when a
                // get for it returns a fault.
                if (String.IsNullOrEmpty(newSourceId)) {
                    string xml =
                                "<Item type='Property' action='get' select='name' >" +
                                "  <source_id>" + relationshipTypeId + "</source_id>" +
                                "  <name>source_type</name>" +
                                "</Item>";

                    var filterDom = XML.CreateNewXMLDocument();
                    var queryResDom = XML.CreateNewXMLDocument();

                    filterDom.LoadXml(xml);
                    CCO.GetItem.GetItemInternal(filterDom, queryResDom);


                    if (!XML.HasAnyFault(queryResDom)) {
                        //'source_type' prop already exists - do nothing;
                    }
                    else {
                        //we should add 'source_type' prop
                        const bool isHidden = true;
                        var result = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name
                            , "ItemType");
                        var itemTypeId = result.Id;
                        xml = "<Item type='Property' action='add' doGetItem='0'>"
                            + "<is_hidden>" + (isHidden ? "1" : "0") + "</is_hidden>"
                            + "<is_hidden2>" + (isHidden ? "1" : "0") + "</is_hidden2>"
                            + "<name>" + "source_type" + "</name>"
                            + "<data_type>" + "item" + "</data_type>"
                            + "<data_source>" + itemTypeId + "</data_source>"
                            + "<source_id>" + relationshipTypeId + "</source_id>"
                            + "</Item>";

                        var request = XML.CreateNewXMLDocument();
                        request.LoadXml(xml);
                        // The property is added through the normal add path; a fault from it is
                        // thrown with its error document.
                        CCO.AddItem.AddItemImpl(request, error);

                        if (XML.HasAnyFault(error))
                            throw new InnovatorServerException(error);
                    }
                }
                // When a source is being set on a type that had none, an existing source_type
                // property is deleted; a fault from the get means there is nothing to delete.
                if (String.IsNullOrEmpty(oldSourceId)) {
                    string xml =
                                "<Item type='Property' action='get' select='name' >" +
                                "  <source_id>" + relationshipTypeId + "</source_id>" +
                                "  <name>source_type</name>" +
                                "</Item>";

                    var filterDom = XML.CreateNewXMLDocument();
                    var queryResDom = XML.CreateNewXMLDocument();

                    filterDom.LoadXml(xml);
                    CCO.GetItem.GetItemInternal(filterDom, queryResDom);


                    if (XML.HasAnyFault(queryResDom)) {
                        //'source_type' prop not found - do nothing;
                    }
                    else {
                        xml =
                                "<Item type=\"Property\" action=\"delete\" " +
                                "where=\"Property.name=\'" + "source_type" + "\' " +
                                "AND Property.source_id=\'" + relationshipTypeId + "\'\" " +
                                "doGetItem=\"0\"/>";
                        var request = XML.CreateNewXMLDocument();
                        request.LoadXml(xml);

                        // The delete goes through ApplyItem with a where clause on name and
                        // source_id; a fault is thrown.
                        CCO.ApplyItem.ApplyItem_Internal(request, error);

                        if (XML.HasAnyFault(error))
                            throw new InnovatorServerException(error);
                    }
                }

                needClearCache = true;
            }
            #endregion
            //2. Update #related_id# constraint is required
            if (!String.Equals(newRelatedId, oldRelatedId, StringComparison.Ordinal)) {
                // The related side follows the same order as the source side: drop the old key,
                // check orphans, add the new key, update data_source and the RelationshipType row.
                AlterConstraintIfRequired(oldRelatedId, tableName);

                if (!String.IsNullOrEmpty(newRelatedId)) {
                    targetTableName = GetInstanceData(newRelatedId);

                    // Any relationship row whose related_id has no match in the new related table,
                    // NULL included, blocks the change.
                    sqlQuery = @" SELECT COUNT(*)  FROM (SELECT s.id FROM " + InnDatabase.GetTableName(tableName)
                               + @" f " + " LEFT OUTER JOIN " + InnDatabase.GetTableName(targetTableName)
                               + @" s ON f.related_id = s.id) o " + @" WHERE id IS NULL ";
                    queryResult = db.ExecuteSelectCommand(sqlQuery);
                    countReferencedItems = Conversions.ToInteger(queryResult[0]);

                    if (countReferencedItems > 0) {
                        var stringError = CCO.ErrorLookup.Lookup("BeforeRelationshipTypeUpdate_OldRelDataSourceUsed", relName);
                        XML.SetErrorMessage(error, FaultCodes.Aras_GeneralServerFault, stringError
                            , "UpdateItem: BeforeRelationshipTypeUpdate: There are items of type " + relName
                            + " which use old related_id data_source");

                        throw new InnovatorServerException(error);
                    }

                    AddConstraint(db, tableName, targetTableName, "related_id");
                }
                UpdateDataSourceForProperty(CCO, relationshipTypeId, "related_id", newRelatedId, true);

                sqlQuery = " UPDATE " + relationshipTypeTableName + @" SET related_id = @related_id " + @" WHERE id = @id";
                parameters.Clear();
                parameters.Add("@id", InnovatorDataType.item_, itemId);
                if (String.IsNullOrEmpty(newRelatedId))
                    parameters.Add("@related_id", InnovatorDataType.item_, null);
                else
                    parameters.Add("@related_id", InnovatorDataType.item_, newRelatedId);

                db.ExecuteSQL(sqlQuery, parameters);

                needClearCache = true;
            }
            // A name absent from the request keeps the stored name, so no rename happens.
            var newName = GetItemProperty(item, "name");

            if (newName == null)
                newName = relName;

            if (!String.Equals(newName, relName, StringComparison.Ordinal)) {
                // The table is renamed first, then the ItemType row gets the generated table name
                // and the new name, so the row never names a table that does not exist yet.
                var newTableName = ItemTypeItemTypeInfo.GenerateTableName(newName);

                // rename table first
                db.RenameTable(tableName, newTableName);

                //update ItemType itself
                sqlQuery = " UPDATE " + itemTypeTableName + " SET [instance_data]=@instance_data, [name]=@name " + @" WHERE [id]=@id";
                parameters.Clear();
                parameters.Add("@instance_data", InnovatorDataType.string_, newTableName);
                parameters.Add("@name", InnovatorDataType.string_, newName);
                parameters.Add("@id", InnovatorDataType.item_, relationshipTypeId);
                db.ExecuteSQL(sqlQuery, parameters);

                needClearCache = true;
            }

            // One cache clear for the relationship ItemType covers source, related and name
            // changes.
            if (needClearCache) {
                CCO.Cache.ClearCachedItemInternal("ItemType", relationshipTypeId);
            }
        }

        /// <summary>
        /// Adds a foreign key from fkTable.propertyName to fkRelatedTable.id under a newly
        /// generated name, only when both tables exist. The matching DROP statement is passed to
        /// ExecuteDDL by reference.
        /// </summary>
        internal static void AddConstraint(IInnovatorDatabase innovatorDatabase, string fkTable, string fkRelatedTable, string propertyName) {
            if (innovatorDatabase.TableExists(fkTable) && innovatorDatabase.TableExists(fkRelatedTable)) {
                var constraintName = innovatorDatabase.GetNewFKName();
                var errStmt = " ALTER TABLE " + innovatorDatabase.GetTableName(fkTable)
                            + " ADD CONSTRAINT " + constraintName
                            + " FOREIGN KEY (" + propertyName + ")"
                            + " REFERENCES " + innovatorDatabase.GetTableName(fkRelatedTable) + "(id)";

                var sqlStmt = "ALTER TABLE " + innovatorDatabase.GetTableName(fkTable)
                            + " DROP CONSTRAINT " + constraintName;

                innovatorDatabase.ExecuteDDL(errStmt, ref sqlStmt);
            }
        }

        /// <summary>
        /// Sets data_source of the named property of an ItemType, with empty meaning NULL, after
        /// the basket-task check passes. directlyInDB writes the Property row with SQL; otherwise
        /// an edit request goes through ApplyItem, and a fault is thrown.
        /// </summary>
        internal static void UpdateDataSourceForProperty(CallContext callContext, string sourceId, string propertyName, string newValue, bool directlyInDB) {
            ItemTypePropertyInfo.CheckThatItemPropertyIsNotOfTypeInBasketTask(
                callContext.Cache, callContext.ErrorLookup, newValue, sourceId);

            if (directlyInDB) {
                var innDB = callContext.DB.InnDatabase;
                var updateStatement = " UPDATE " + innDB.GetTableName("PROPERTY")
                                      + " SET data_source = @data_source " + @" WHERE source_id = @id AND name = @prop_name";
                var parameters = new InnovatorDBCommandParameterCollection();
                parameters.Add("@id", InnovatorDataType.item_, sourceId);
                parameters.Add("@prop_name", InnovatorDataType.string_, propertyName);
                if (String.IsNullOrEmpty(newValue))
                    parameters.Add("@data_source", InnovatorDataType.item_, null);
                else
                    parameters.Add("@data_source", InnovatorDataType.item_, newValue);

                innDB.ExecuteSQL(updateStatement, parameters);
            }
            else {
                var request = XML.CreateNewXMLDocument();

                request.LoadXml("<Item />");
                var rootElement = request.DocumentElement;

                rootElement.SetAttribute("type", "Property");
                // The edit request finds the property by name and source id through a where
                // attribute and asks for no get in the response.
                rootElement.SetAttribute("where",
                    "[NAME]='" + propertyName + "' and [SOURCE_ID]='" + sourceId + "'");
                rootElement.SetAttribute("doGetItem", "0");


                if (String.IsNullOrEmpty(newValue))
                    XML.SetItemPropertyNullInternal(rootElement, "data_source", true);
                else
                    XML.SetItemProperty(rootElement, "data_source", newValue);

                var response = XML.CreateNewXMLDocument();

                callContext.ApplyItem.EditItem(request, response);
                if (XML.HasAnyFault(response)) {
                    // corrupted data (cannot save new property)
                    throw new InnovatorServerException(response);
                }
            }
        }

        /// <summary>
        /// With postponement requested, only RebuildUniqueConstraint is set for later processing;
        /// otherwise the column is added to or removed from the item type's unique constraint now.
        /// </summary>
        private void HandleUniqueConstraintChange(UpdateItemInstructions instructions, bool doAdd,
             string ItemTypeID, string tableName, string propID, string columnName) {
            if (instructions.PostponeUniqueConstraintModification) {
                instructions.RebuildUniqueConstraint = true;
            }
            else {
                if (doAdd)
                    DB.AddToUniqueConstraint(this.InnDatabase, ItemTypeID, tableName, propID, columnName);
                else
                    DB.RemoveFromUniqueConstraint(this.InnDatabase, ItemTypeID, tableName, propID);
            }
        }

        /// <summary>
        /// Applies a Property change to the owning ItemType's table before the Property row is
        /// updated. Steps: MD5 protection removal, relationship retargeting, stored length and name
        /// checks. Then one of four data-type paths runs; three of them return early. The rest
        /// covers renames, item-type safety, column alteration, indexes and keys, and sets
        /// RebuildKeyedName for AfterPropertyUpdate.
        /// </summary>
        private void BeforePropertyUpdate(ItemTypeInfo itemType, XmlElement item, string id, UpdateItemInstructions instructions) {
            // Md5Params is filled first; a false third slot means the type is leaving md5, so
            // column protection is removed before the column changes.
            SetMd5Permission(itemType, item, id, ref instructions.Md5Params);

            if (instructions.Md5Params[2] != null && !Conversions.ToBoolean(instructions.Md5Params[2])) {
                InnDatabase.RemoveMd5ColumnProtection(Conversions.ToString(instructions.Md5Params[0]), Conversions.ToString(instructions.Md5Params[1]));
            }

            // errDom only collects messages for the exceptions thrown below.
            XmlDocument errDom = XML.CreateNewXMLDocument();

            //1.3. Find source_id and data_sourse if they were not included in request
            InnovatorDatabase db = InnDatabase;
            // info is the stored definition of the property, read from the database before the
            // update.
            PropertyInfo info = PropertyInfo.Create(this.InnDatabase, id);

            ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, info.Source_id);

            string itemTypeName = itemTypeInfo.Name;
            string itemTypeId = itemTypeInfo.Id;
            string itemTypeInstDataTable = itemTypeInfo.Instance_data;
            string changedPropName = info.Name;

            XmlDocument relshipItemTypeListDom = CreateXMLDocument();

            string selStatement;
            var parameters = new InnovatorDBCommandParameterCollection();
            InnovatorDataSet selectResult = null;
            // For source_id or related_id of a relationship ItemType, the data_source change is
            // turned into a RelationshipType request for the changed side plus the current value
            // of the other side, then run through BeforeRelationshipTypeUpdate. Example:
            // related_id with data_source X gives related_id X and the current source_id.
            if (String.Equals(info.Name, "source_id", StringComparison.Ordinal) || String.Equals(info.Name, "related_id", StringComparison.Ordinal)) {
                //1.3.1. Source and target of relationship type can be changed manualy
                selStatement = @" SELECT [id], [source_id], [related_id]  FROM " + this.InnDatabase.GetTableName("RELATIONSHIPTYPE") + @" WHERE [relationship_id]=@id";
                parameters.Clear();
                parameters.Add("@id", InnovatorDataType.item_, itemTypeId);
                selectResult = db.ExecuteSelectCommand(selStatement, parameters);

                var relTypeId = Conversions.ToString(selectResult["id"]);
                var relTypeSourceId = Conversions.ToString(selectResult["source_id", ""]);
                var relTypeRelatedId = Conversions.ToString(selectResult["related_id", ""]);

                var xq = "<Item type='RelationshipType' id='" + relTypeId + "'>";
                if (XML.IsItemPropertyNullInternal(item, "data_source")) {
                    xq = xq + "<" + info.Name + " is_null='1' />";
                }
                else {
                    var data_source = CCO.XML.GetRelId(item, "data_source");
                    // An absent data_source adds no element for the changed side, so
                    // BeforeRelationshipTypeUpdate keeps its stored target.
                    if (data_source != null) {
                        if (String.Compare(data_source, "", StringComparison.Ordinal) == 0)
                            xq = xq + "<" + info.Name + " is_null='1' />";
                        else
                            xq = xq + "<" + info.Name + ">" + data_source + "</" + info.Name + ">";
                    }
                }

                if (String.Equals(info.Name, "source_id", StringComparison.Ordinal)) {
                    if (String.IsNullOrEmpty(relTypeRelatedId))
                        xq = xq + "<related_id is_null='1' />";
                    else
                        xq = xq + "<related_id>" + relTypeRelatedId + "</related_id>";
                }
                else {
                    if (String.IsNullOrEmpty(relTypeSourceId))
                        xq = xq + "<source_id is_null='1' />";
                    else
                        xq = xq + "<source_id>" + relTypeSourceId + "</source_id>";
                }

                xq = xq + "</Item>";

                relshipItemTypeListDom.LoadXml(xq);

                BeforeRelationshipTypeUpdate(relshipItemTypeListDom.DocumentElement, relTypeId);
            }
            // When stored_length is sent, it is applied for the requested data type, or the stored
            // one when no type is sent.
            if (XML.ItemPropertyExists(item, "stored_length")) {
                InnovatorDataType newDataType = info.Data_type;
                if (XML.ItemPropertyExists(item, "data_type"))
                    newDataType = DataTypesConverter.StringToInnDataTypes(GetItemProperty(item, "data_type"));

                ItemTypePropertyInfo.SetPropertyStoredLengthIfNeed(item, newDataType, GetItemProperty(item, "stored_length"));
            }

            // The new definition is built from the request with the stored definition supplying
            // anything left out.
            var newPropInfo = new PropertyInfo(item, (ICache)CCO.Cache, (XML)CCO.XML, info);

            if (XML.HasAnyFault(errDom))
                throw new InnovatorServerException(errDom);

            // Only a rename is validated; an invalid new name throws before any column change.
            if (!String.Equals(newPropInfo.Name, info.Name, StringComparison.Ordinal)
                && !CCO.Utilities.IsPropertyNameValidInternal(newPropInfo.Name)) {
                var strError = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_PropNameInvalid", newPropInfo.Name);
                XML.SetErrorMessage(errDom, FaultCodes.Aras_GeneralServerFault, strError, "Property Name \"" + newPropInfo.Name + "\" is not valid");
                throw new InnovatorServerException(errDom);
            }

            // Translation list for the new name, filled with default values from the request; it
            // is used when the property turns into ml_string from foreign or federated.
            PropertyTranslationsList tmpTrans = I18NHelper.GetTranslationsList4Property(newPropInfo.Name, itemTypeId, false);
            beforePropertyUpdate_populateByDefaultValues(tmpTrans, item, null);

            //first switch - property is changing from innovator stady to ml_string
            if (info.Data_type == InnovatorDataType.federated_ || info.Data_type == InnovatorDataType.foreign_) {
                // From foreign/federated: staying foreign/federated changes nothing. Becoming
                // ml_string adds one nullable string column per translation. Any other type adds
                // one column with index and unique constraint as defined. The method then returns.
                if (newPropInfo.Data_type == InnovatorDataType.federated_ || newPropInfo.Data_type == InnovatorDataType.foreign_) {
                }
                else if (newPropInfo.Data_type == InnovatorDataType.ml_string_) {
                    foreach (PropertyTranslationsList.TranslationInfo tmp in tmpTrans) {
                        InnovatorDBColumn column = new InnovatorDBColumn(tmp.Name, InnovatorDataType.string_);
                        if (!String.IsNullOrEmpty(tmp.Default_value)) {
                            column.DefaultValue = tmp.Default_value;
                        }
                        column.Collation = tmp.Lang_collation;
                        column.StoredLength = newPropInfo.Stored_length;
                        column.Nullable = true;
                        InnDatabase.AddColumn(itemTypeInstDataTable, column);
                    }
                }
                else {
                    var column = new InnovatorDBColumn(newPropInfo.Name, newPropInfo.Data_type);
                    column.Nullable = !newPropInfo.Is_required;
                    column.DefaultValue = newPropInfo.Default_value;
                    column.Precision = newPropInfo.Prec;
                    column.Scale = newPropInfo.Scale;
                    column.StoredLength = newPropInfo.Stored_length;
                    InnDatabase.AddColumn(itemTypeInstDataTable, column);
                    if (newPropInfo.Is_indexed) {
                        InnDatabase.AddIndex(itemTypeInstDataTable, newPropInfo.Name);
                    }
                    if (newPropInfo.Is_keyed) {
                        DB.AddToUniqueConstraint(db, itemTypeId, itemTypeInstDataTable, id, newPropInfo.Name);
                    }
                }
                return;
            }
            //second swithc - type property changes from ml_string to something else...
            else if (newPropInfo.Data_type == InnovatorDataType.federated_ || newPropInfo.Data_type == InnovatorDataType.foreign_) {
                // To foreign/federated: an ml_string source drops every translation column; any
                // other type drops index, unique constraint, column constraints and the column.
                // The method then returns.
                if (info.Data_type == InnovatorDataType.federated_ || info.Data_type == InnovatorDataType.foreign_) { //thing that was compared earlier
                }
                else if (info.Data_type == InnovatorDataType.ml_string_) {
                    foreach (PropertyTranslationsList.TranslationInfo tmp in tmpTrans) {
                        db.DropColumnConstraints(itemTypeInstDataTable, tmp.Name);
                        db.DropColumn(itemTypeInstDataTable, tmp.Name);
                    }
                }
                else {
                    db.DropColumnConstraints(itemTypeInstDataTable, info.Name);
                    if (info.Is_indexed) {
                        InnDatabase.RemoveIndex(itemTypeInstDataTable, info.Name);
                    }
                    if (info.Is_keyed) {
                        DB.RemoveFromUniqueConstraint(db, itemTypeId, itemTypeInstDataTable, id);
                    }
                    db.DropColumn(itemTypeInstDataTable, info.Name);
                }
                return;
            }

            //third switch - in and out types are multi language
            if (newPropInfo.Data_type == InnovatorDataType.ml_string_) {
                // ml_string target: the new translation list takes defaults from the old ml
                // columns when the old type was ml_string, and from the request.
                var transArr = I18NHelper.GetTranslationsList4Property(newPropInfo.Name, itemTypeId, false);
                beforePropertyUpdate_populateByDefaultValues(transArr, item,
                    info.Data_type == InnovatorDataType.ml_string_ ? info.Name : "");
                bool dtIsChanged;
                var arrOldInfo = I18NHelper.GetTranslationsList4Property(info.Name, itemTypeId, info.Data_type == InnovatorDataType.ml_string_);

                // Coming from a different type, the old column loses its index, unique constraint
                // and column constraints.
                if (info.Data_type != newPropInfo.Data_type) { //types were always were different
                    if (info.Is_indexed) {
                        db.RemoveIndex(itemTypeInstDataTable, info.Name);
                    }
                    if (info.Is_keyed) {
                        DB.RemoveFromUniqueConstraint(db, itemTypeId, itemTypeInstDataTable, id);
                    }
                    db.DropColumnConstraints(itemTypeInstDataTable, info.Name);
                }
                else if (info.Data_type == InnovatorDataType.ml_string_) {  //neev to remove all constraints
                    // Staying ml_string, every language column loses its constraints so they can
                    // be altered or renamed.
                    for (int idx = 0; idx <= arrOldInfo.Count - 1; idx++) {
                        db.DropColumnConstraints(itemTypeInstDataTable, arrOldInfo[idx].Name);
                    }
                }

                //create ml column if such doesn't exist yet
                foreach (PropertyTranslationsList.TranslationInfo newInfo in arrOldInfo) {
                    // Any language column still missing is created as a nullable string column
                    // with its language collation.
                    if (!db.TableColumnExists(itemTypeInstDataTable, newInfo.Name)) {
                        InnovatorDBColumn column = new InnovatorDBColumn(newInfo.Name, newInfo.Data_type);
                        column.Nullable = true;
                        column.StoredLength = newPropInfo.Stored_length;
                        column.Collation = newInfo.Lang_collation;
                        InnDatabase.AddColumn(itemTypeInstDataTable, column);
                    }
                }

                if (!String.Equals(newPropInfo.Name, info.Name, StringComparison.Ordinal)) {
                    //rename ml columns
                    if (Constants.SystemProperties.IsMatch(info.Name)) {
                        var strError1 = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_SystemPropsCantBeModified", info.Name);
                        XML.SetErrorMessage(errDom, FaultCodes.Aras_GeneralServerFault, strError1);
                        throw new InnovatorServerException(errDom);
                    }
                    // Columns are renamed per language, matching old and new translations by
                    // Lang_id.
                    foreach (PropertyTranslationsList.TranslationInfo newInfo in transArr) {
                        foreach (PropertyTranslationsList.TranslationInfo oldInfo in arrOldInfo) {
                            if (String.Compare(newInfo.Lang_id, oldInfo.Lang_id, StringComparison.Ordinal) == 0)
                                db.RenameColumn(itemTypeInstDataTable, oldInfo.Name, newInfo.Name);
                        }
                    }
                }
                //going to change types of primary ml column only...

                //changing type or size...
                var storedLengthDoesnMatter = info.Stored_length == newPropInfo.Stored_length;

                // dtIsChanged is false only when stored length, data type and name are unchanged
                // and the old property was not required.
                if (storedLengthDoesnMatter && info.Data_type == newPropInfo.Data_type && !info.Is_required && String.Compare(newPropInfo.Name, info.Name, StringComparison.Ordinal) == 0 && info.Data_type == newPropInfo.Data_type)
                    dtIsChanged = false;
                else
                    dtIsChanged = true;

                // defWasChanged becomes true as soon as a new translation with a non-empty default
                // has a matching old language.
                var defWasChanged = false;
                foreach (PropertyTranslationsList.TranslationInfo newInfo in transArr) {
                    foreach (PropertyTranslationsList.TranslationInfo oldInfo in arrOldInfo) {
                        if (String.Compare(oldInfo.Lang_id, newInfo.Lang_id, StringComparison.Ordinal) == 0 && String.Compare(newInfo.Default_value, "", StringComparison.Ordinal) != 0) {
                            defWasChanged = true;
                            break;
                        }
                    }
                    if (defWasChanged) break;
                }

                // With neither change, nothing more is done for the ml columns.
                if (!dtIsChanged && !defWasChanged) return; //nothing to do

                foreach (PropertyTranslationsList.TranslationInfo newInfo in transArr) {
                    foreach (PropertyTranslationsList.TranslationInfo oldInfo in arrOldInfo) {
                        if (String.Compare(oldInfo.Lang_id, newInfo.Lang_id, StringComparison.Ordinal) == 0) {
                            // A language column is altered when the type or length changed or its
                            // default differs; a non-empty default is cast and added back as a
                            // column constraint.
                            if (dtIsChanged || String.Compare(oldInfo.Default_value, newInfo.Default_value, StringComparison.Ordinal) != 0) {
                                InnovatorDBColumn col = new InnovatorDBColumn(newInfo.Name, InnovatorDataType.string_);
                                col.Nullable = true;
                                col.StoredLength = newPropInfo.Stored_length;
                                col.Collation = newInfo.Lang_collation;
                                InnDatabase.AlterColumn(itemTypeInstDataTable, col);
                                var def = newInfo.Default_value;
                                if (!String.IsNullOrEmpty(def)) {
                                    def = InnDatabase.sqlCast(def, InnovatorDataType.string_);
                                    InnDatabase.AddColumnConstraints(itemTypeInstDataTable, col.Name, def);
                                }
                            }
                        }
                    }
                }
                return;
            }
            else if (info.Data_type == InnovatorDataType.ml_string_) {
                //removing ml...

                var arrOldInfo = I18NHelper.GetTranslationsList4Property(info.Name, itemTypeId);

                //drop all cols for enu-ned => lastCol is required to be used for any column
                string lastCol = null;
                // Leaving ml_string drops every language column except the default-language one,
                // which stays under the old name and is renamed and altered below like an ordinary
                // column.
                foreach (PropertyTranslationsList.TranslationInfo oldInfo in arrOldInfo) {
                    lastCol = oldInfo.Name;
                    if (oldInfo.Lang_is_default) continue; //enu-ned will be transformed to needed type
                    db.DropColumnConstraints(itemTypeInstDataTable, lastCol);
                    db.DropColumn(itemTypeInstDataTable, lastCol);
                }

            }

            // System properties cannot be renamed; otherwise the column is renamed and the later
            // steps use the new name.
            if (!String.Equals(newPropInfo.Name, info.Name, StringComparison.Ordinal)) {
                if (Constants.SystemProperties.IsMatch(info.Name)) {
                    var strError2 = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_SystemPropsCantBeModified", info.Name);
                    XML.SetErrorMessage(errDom, FaultCodes.Aras_GeneralServerFault, strError2);
                    throw new InnovatorServerException(errDom);
                }
                //rename enu-ned column
                db.RenameColumn(itemTypeInstDataTable, info.Name, newPropInfo.Name);
                changedPropName = newPropInfo.Name;
            }

            // Example: text → item gives true; item → item with data source A → B gives true; item
            // → item with the same or empty new data source gives false.
            bool isProcessItemType = false;
            if (newPropInfo.Data_type == InnovatorDataType.item_)
                isProcessItemType = info.Data_type != InnovatorDataType.item_;
            if (!isProcessItemType)
                if (newPropInfo.Data_type == InnovatorDataType.item_) isProcessItemType = String.Compare(newPropInfo.Data_source, "", StringComparison.Ordinal) != 0 && String.Compare(info.Data_source, newPropInfo.Data_source, StringComparison.Ordinal) != 0;

            //1.11. Additional sanity check for Item property (OldProp.DataType != 'item') &&  (NewProp.DataType ='item')
            if (isProcessItemType) {
                // Outside source_id and related_id, switching to an item type or a new data source
                // is refused while any row has a value in the column.
                if (String.Compare(info.Name, "related_id", StringComparison.Ordinal) != 0 && String.Compare(info.Name, "source_id", StringComparison.Ordinal) != 0) {
                    //Excluding relationship id columns.
                    selStatement = @"SELECT COUNT(" + changedPropName + @")  FROM " + InnDatabase.GetTableName(itemTypeInstDataTable) + @" WHERE " + changedPropName + @" IS NOT NULL";
                    selectResult = db.ExecuteSelectCommand(selStatement);

                    if (Conversions.ToInteger(selectResult[0]) > 0) {
                        var strError3 = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_OldDataSourceUsed", itemTypeName, info.Name);
                        XML.SetErrorMessage(errDom, FaultCodes.Aras_GeneralServerFault, strError3);
                        throw new InnovatorServerException(errDom);
                    }
                }
            }

            var defValOld = new InnovatorDBColumn(changedPropName, info.Data_type);
            defValOld.DefaultValue = info.Default_value;
            defValOld.Nullable = !info.Is_required;
            defValOld.Precision = info.Prec;
            defValOld.Scale = info.Scale;
            defValOld.StoredLength = info.Stored_length;
            // Column definitions are compared as the SQL the database would use to add them, so
            // any change in type, length, precision, scale, nullability or default shows up as
            // different text.
            var oldColDef = InnDatabase.GetColumnDefinition(defValOld, ActionOnDbTableColumn.Add);

            var defValNew = new InnovatorDBColumn(changedPropName, newPropInfo.Data_type);
            defValNew.DefaultValue = newPropInfo.Default_value;
            defValNew.Nullable = !newPropInfo.Is_required;
            defValNew.Precision = newPropInfo.Prec;
            defValNew.Scale = newPropInfo.Scale;
            defValNew.StoredLength = newPropInfo.Stored_length;
            var newColDef = InnDatabase.GetColumnDefinition(defValNew, ActionOnDbTableColumn.Add);


            if (!String.Equals(newColDef, oldColDef, StringComparison.Ordinal)) {
                // A change of definition must be allowed by CanBeCustomizedSuchWay; system
                // properties fail with the same message as a rename.
                if (!info.CanBeCustomizedSuchWay(newPropInfo)) {
                    var strError4 = CCO.ErrorLookup.Lookup("BeforePropertyUpdate_SystemPropsCantBeModified", info.Name);
                    XML.SetErrorMessage(errDom, FaultCodes.Aras_GeneralServerFault, strError4);
                    throw new InnovatorServerException(errDom);
                }

                // Decimal columns use a user-defined type named DATA_TYPE_ plus the property id.
                // It is created on a switch to decimal and altered when precision, scale or
                // nullability changes.
                if (defValNew.DataType == InnovatorDataType.decimal_) {
                    //user defined data type has restriction - you can only switch from... to... 
                    string nullDef = null;
                    var sqlType = InnDatabase.GetSQLType(defValNew.DataType, null, defValNew.Precision, defValNew.Scale);
                    if (defValNew.Nullable == true)
                        nullDef = "NULL";
                    else
                        nullDef = "NOT NULL";
                    var userDefName = string.Format(CultureInfo.InvariantCulture
                        , "DATA_TYPE_{0}", id);
                    if (defValOld.DataType != InnovatorDataType.decimal_)
                        db.CreateUserDefinedDataType(userDefName, sqlType, nullDef);
                    else if (String.Compare(defValOld.Precision, defValNew.Precision, StringComparison.Ordinal) != 0 || defValOld.Scale != defValNew.Scale || defValOld.Nullable != defValNew.Nullable)
                        db.AlterUserDefinedDataType(userDefName, sqlType, nullDef);
                }
                else if (defValOld.DataType == InnovatorDataType.decimal_) {
                    // Leaving decimal drops the property's user-defined type.
                    var userDefName = string.Format(CultureInfo.InvariantCulture
                        , "DATA_TYPE_{0}", id);
                    db.DropUserDefinedDataType(userDefName);
                }

                // Keys, index and constraints are removed before AlterColumn and restored after
                // it; the unique key goes through HandleUniqueConstraintChange, which may postpone
                // it.
                if (info.Is_keyed) {
                    DB.RemoveFromUniqueConstraint(db, itemTypeId, itemTypeInstDataTable, id);
                }
                if (info.Is_indexed) {
                    db.RemoveIndex(itemTypeInstDataTable, changedPropName);
                }
                db.DropColumnConstraints(itemTypeInstDataTable, changedPropName);
                db.AlterColumn(itemTypeInstDataTable, defValNew);
                if (!String.IsNullOrEmpty(defValNew.DefaultValue)) {
                    var def = InnDatabase.sqlCast(newPropInfo.Default_value, newPropInfo.Data_type, newPropInfo.Stored_length, newPropInfo.Prec, newPropInfo.Scale);
                    db.AddColumnConstraints(itemTypeInstDataTable, changedPropName, def);
                }

                if (newPropInfo.Is_indexed) {
                    db.AddIndex(itemTypeInstDataTable, changedPropName);
                }

                if (newPropInfo.Is_keyed) {
                    HandleUniqueConstraintChange(instructions, true, itemTypeId, itemTypeInstDataTable, id, changedPropName);
                }
            }
            else {
                // With an unchanged definition, only index and keyed flags that differ from the
                // stored ones are applied.
                if (newPropInfo.Is_indexed != info.Is_indexed) {
                    if (newPropInfo.Is_indexed && !info.Is_indexed) {
                        db.AddIndex(itemTypeInstDataTable, changedPropName);
                    }
                    else if (!newPropInfo.Is_indexed && info.Is_indexed) {
                        db.RemoveIndex(itemTypeInstDataTable, changedPropName);
                    }

                }

                if ((newPropInfo.Is_keyed && !info.Is_keyed) || ((!newPropInfo.Is_keyed && info.Is_keyed))) {
                    var add = newPropInfo.Is_keyed && !info.Is_keyed;
                    HandleUniqueConstraintChange(instructions, add, itemTypeId, itemTypeInstDataTable, id, changedPropName);
                }
            }

            // An md5 property cannot take part in the keyed name, so a keyed name order throws.
            if (newPropInfo.Data_type == InnovatorDataType.md5_) {
                if (newPropInfo.Keyed_name_order.HasValue) {
                    string strError = this.CallContext.ErrorLookup.Lookup("Property_FieldRestricted", "Keyed Name Order", newPropInfo.Name, "MD5");
                    XML.SetErrorMessage(errDom, FaultCodes.Aras_GeneralServerFault, strError);
                    throw new InnovatorServerException(errDom);
                }
            }

            // AfterPropertyUpdate rebuilds keyed names only when the keyed name order changed.
            instructions.RebuildKeyedName = info.Keyed_name_order != newPropInfo.Keyed_name_order;
        }

        /// <summary>
        /// Fills default values in transArr. First, when oldMLPropNm is given, defaults are copied
        /// from the old ml property's translations of the same language. Then values present in the
        /// request are read per language through the xpaths of the default_value translations on
        /// the ItemType item type, and these override the earlier ones.
        /// </summary>
        private void beforePropertyUpdate_populateByDefaultValues(PropertyTranslationsList transArr, XmlElement propItm, string oldMLPropNm) {
            string def_v = null;

            if (oldMLPropNm != null && String.Compare(oldMLPropNm, "", StringComparison.Ordinal) != 0) {
                // Properties do populate.
                var parameters = new InnovatorDBCommandParameterCollection();
                // The request's property id gives its owning ItemType; an id with no row throws
                // ArgumentException.
                parameters.Add("@id", InnovatorDataType.item_, CCO.XML.GetNotEmptyId(propItm));

                InnovatorDataSet sqlResDs = CCO.Variables.InnDatabase.ExecuteSelectCommand(
                    "SELECT [source_id] FROM " + InnDatabase.GetTableName("PROPERTY") + " WHERE [id]=@id"
                    , parameters);

                if (sqlResDs.Eof)
                    throw new ArgumentException("Input Property Item has incorrect id=" + propItm.GetAttribute("id"));

                var sourceId = Conversions.ToString(sqlResDs["source_id", ""]);
                var arrTmpTrans = I18NHelper.GetTranslationsList4Property(oldMLPropNm, sourceId);

                foreach (PropertyTranslationsList.TranslationInfo _old in arrTmpTrans) {
                    foreach (PropertyTranslationsList.TranslationInfo trans in transArr) {
                        if (String.Compare(trans.Lang_id, _old.Lang_id, StringComparison.Ordinal) == 0) {
                            def_v = _old.Default_value;
                            if (def_v != null) {
                                trans.Default_value = def_v;
                            }
                        }
                    }
                }
            }

            var ct = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "ItemType");
            var arrCTOld = I18NHelper.GetTranslationsList4Property("default_value", ct.Id, false);

            foreach (PropertyTranslationsList.TranslationInfo trans in transArr) {
                foreach (PropertyTranslationsList.TranslationInfo ctOld in arrCTOld) {
                    if (String.Compare(trans.Lang_id, ctOld.Lang_id, StringComparison.Ordinal) == 0) {
                        //It wouldn't be possible to nullify default value
                        def_v = XML.GetNodeElement(propItm, ctOld.Xpath);
                        // A value missing from the request leaves the existing default in place,
                        // so this step cannot clear a default.
                        if (def_v != null) {
                            trans.Default_value = def_v;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs after the Property row is updated. It finds the owning ItemType, clears its cached
        /// properties and, when flagged, rebuilds its keyed names. When the property became md5, it
        /// adds column protection using the table and name stored by SetMd5Permission.
        /// </summary>
        private void AfterPropertyUpdate(Cache cache, InnovatorDatabase connection, ItemTypeInfo propertyInfoItemType, string id, UpdateItemInstructions instructions) {
            InnovatorDataSet ds = DB.GetItemInfoFromDatabase(connection, CCO.ErrorLookup, propertyInfoItemType, new string[] { "source_id" }, new ItemCriteria(CCO.ErrorLookup, "id", new String[] { id }));

            var sourceId = Conversions.ToString(ds["SOURCE_ID"]);
            cache.ClearPropertiesInCache(sourceId);

            if (instructions.RebuildKeyedName) {
                var itemType = cache.GetItemTypeFromCache(CriteriaType.Id, sourceId);
                CCO.Utilities.RebuildKeyedName(cache, connection, new string[] { itemType.Name });
            }

            if (Conversions.ToBoolean(instructions.Md5Params[2]))
                InnDatabase.AddMd5ColumnProtection(Conversions.ToString(instructions.Md5Params[0]), Conversions.ToString(instructions.Md5Params[1]));
        }
    }

}
