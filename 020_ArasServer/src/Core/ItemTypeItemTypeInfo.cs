/*
 * Provides the add and update hooks that run when the item being saved defines an ItemType, and
 * keeps that ItemType's instance table, system Property rows and related records in step with it.
 * BeforeAdd fills in defaults and validates the versioning settings. AfterAdd then merges
 * generated system Property definitions into the item's Relationships, records the table name,
 * creates the table and puts the system properties first. BeforeUpdate compares the incoming
 * values with the row read through CreateUpdatedItemInfoFromDb and
 * GetColumnsToSelectFromInstanceTableBeforeUpdate. On a change it renames the table, adds or
 * removes relationship and versioning properties and database helpers, and refreshes
 * classifications. AfterUpdate resets saved grid layouts and clears cached RelationshipTypes for
 * each updated ItemType.
 */
namespace Aras.Server.Core
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Globalization;
    using System.Linq;
    using System.Text;
    using System.Xml;

    /// <summary>
    /// Hooks in this class treat the item being saved as an ItemType definition: they write to the
    /// ItemType and RelationshipType tables and create, rename or alter the instance table that the
    /// definition describes.
    /// </summary>
    [Serializable]
    public class ItemTypeItemTypeInfo : ItemTypeInfo
    {
        /// <summary>
        /// Item property that holds the versioning discipline;
        /// GetColumnsToSelectFromInstanceTableBeforeUpdate reads the same column back under the
        /// alias versioning_discipline.
        /// </summary>
        private const string VersioningDisciplinePropertyName = "manual_versioning";

        /// <summary>
        /// Passes the three data sets to the base class unchanged; this class adds no per-instance
        /// state of its own.
        /// </summary>
        internal ItemTypeItemTypeInfo(IInnovatorDataSet itemTypeDs, IInnovatorDataSet lifecycleAndCanAddDs, IInnovatorDataSet morphaeDs)
            : base(itemTypeDs, lifecycleAndCanAddDs, morphaeDs)
        {
        }
        /// <summary>
        /// Runs when an existing ItemType becomes a relationship: it sends a RelationshipType merge
        /// through the add proxy, then queues merges for the four relationship system properties
        /// under the item's Relationships.
        /// </summary>
        static private void AddRelationshipSpecificSystemProperties(XmlNode item, string id, string name, IAddItemProxy addItemProxy)
        {
            // Each Item carries a where clause on source_id and name instead of an action, so it
            // addresses this ItemType's own Property row by name: source_id, related_id, behavior
            // and sort_order. The behavior list is resolved by a nested get on the List named Item
            // Behavior.
            string augmentDom = "<augment><Item type=\"Property\" where=\"source_id='" + id + "' AND name='source_id'\">"
                + "<is_required>0</is_required><is_indexed>1</is_indexed><is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden><is_hidden2>1</is_hidden2><name>source_id</name>"
                + "<data_type>item</data_type><readonly>1</readonly></Item>"
                + "<Item type=\"Property\" where=\"source_id='" + id + "' AND name='related_id'\"><is_required>0</is_required><is_indexed>1</is_indexed><is_keyed>0</is_keyed><name>related_id</name>"
                + "<data_type>item</data_type><readonly>0</readonly></Item>"
                + "<Item type=\"Property\" where=\"source_id='" + id + "' AND name='behavior'\">"
                + "<is_required>0</is_required><is_indexed>0</is_indexed><is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden><is_hidden2>1</is_hidden2><name>behavior</name>"
                + "<data_type>list</data_type><stored_length>64</stored_length>"
                + "<data_source>  <Item type='List' action='get' levels='0' select='id'><name>Item Behavior</name></Item></data_source>"
                + "<readonly>0</readonly></Item>"
                + "<Item type=\"Property\" where=\"source_id='" + id + "' AND name='sort_order'\">"
                + "<is_required>0</is_required><is_indexed>0</is_indexed><is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden><is_hidden2>1</is_hidden2><name>sort_order</name>"
                + "<data_type>integer</data_type><readonly>0</readonly></Item>"
                + "</augment>";

            XmlDocument afsDom = XML.CreateNewXMLDocument();
            afsDom.LoadXml(augmentDom);
            // Selects the Property Items from the augment before the document below is reloaded.
            XmlNodeList childNodes = afsDom.DocumentElement.SelectNodes("Item");

            // The same XmlDocument object is reused, so LoadXml replaces its content, and the
            // document passed to AddItem holds only the RelationshipType merge that binds the
            // ItemType id to its name.
            XmlDocument relationshipTypeDom = afsDom;
            relationshipTypeDom.LoadXml("<Item type='RelationshipType' action='merge'>"
                + "  <name>" + name + "</name>"
                + "  <relationship_id>" + id + "</relationship_id>"
                + "</Item>");
            // Collects faults from the add proxy, and any fault aborts the hook before the item's
            // Relationships are changed.
            XmlDocument errDom = XML.CreateNewXMLDocument();

            addItemProxy.AddItem(afsDom, errDom);
            if (XML.HasAnyFault(errDom))
                throw new InnovatorServerException(errDom);

            // Relationships is created on demand, so an update request that had no Relationships
            // element still gets the merges.
            XmlNode relationships = GetOrCreateRelationshipsTag(item);

            foreach (XmlElement node in childNodes)
            {
                // Merge lets the server update a matching Property row or create it when none
                // matches the where clause.
                node.SetAttribute("action", "merge");

                // Add the node to the Item element...
                relationships.AppendChild(relationships.OwnerDocument.ImportNode(node, true));
            }
        }

        /// <summary>
        /// Runs after the ItemType row is stored. It builds the system Property set for this kind
        /// of ItemType and merges it into the request, saves the generated table name on the row,
        /// creates the table and then reorders Relationships. The table name is also returned to
        /// the caller through itemTypeTableName.
        /// </summary>
        internal override void AfterAdd(XmlElement item, CallContext CCO, ref string itemTypeTableName)
        {
            // Base processing runs first; everything below relies on the id attribute and the name
            // element of the stored item.
            base.AfterAdd(item, CCO, ref itemTypeTableName);

            string id = item.GetAttribute("id");

            //PRE: get ItemType information
            string name = XML.GetNodeElement(item, Constants.DomProperty.Name);
            // A missing or empty name means no table name can be derived, so the hook fails with a
            // localized message and a detail text.
            if (string.IsNullOrEmpty(name))
            {
                var errDom = XML.CreateNewXMLDocument();
                var errMsg = CCO.ErrorLookup.Lookup("AddItem_Implementation_ItemTypeNameNotFound");
                XML.SetErrorMessage(errDom, FaultCodes.Aras_GeneralServerFault, errMsg, "GetItemProperty of name returned Nothing");
                throw new InnovatorServerException(errDom);
            }

            // The implementation type decides whether the polymorphic itemtype list property is
            // added and whether a uniqueness helper column is created below.
            ImplementationType implementationType = ItemTypeInfo.StringToImplementationType(XML.GetNodeElement(item, Constants.DomProperty.ImplementationType));
            // Default language used as xml:lang on every generated label.
            string defaultLanguageCode = I18nSessionContext.Current.GetDefaultLanguageCode();
            StringBuilder strXml = new StringBuilder();
            // The augment root declares the i18n namespace prefix, because the generated label
            // elements use that prefix and would not parse without the declaration.
            strXml.AppendFormat(CultureInfo.InvariantCulture, "<augment xmlns:{0}='{1}'>", Constants.Namespaces.I18nPrefix, Constants.Namespaces.I18nNamespace);
            // Only polymorphic ItemTypes get the itemtype list property; it comes first in the
            // augment, ahead of the common properties.
            if (implementationType == ImplementationType.Polymorphic)
            {
                strXml.Append(GetXmlForSpecificPropertiesOfPolymorphicItemType(name, defaultLanguageCode));     //polymorphic itemtype
            }

            strXml.Append(GetXmlForCommonPropertiesOfAllItemTypes(id, CCO.Cache, defaultLanguageCode));             //common for all itemtypes
            // Only the exact string "1" counts as a relationship; an empty or absent flag adds no
            // source_id, related_id, behavior or sort_order properties.
            if (XML.GetNodeElement(item, "is_relationship") == "1")
            {
                strXml.Append(GetXmlForSpecificPropertiesOfRelationshipItemType(CCO.Cache));   //specific for relationship itemtype
            }

            bool bIsVersionable = false;
            // A versionable ItemType adds release_date, effective_date and superseded_date as
            // plain adds, because no such Property rows exist yet for a new type.
            if ("1" == XML.GetNodeElement(item, Constants.DomProperty.IsVersionable))
            {
                bIsVersionable = true;
                strXml.Append(GetXmlForSpecificPropertiesOfVersionableItemType("action='add' doGetItem='0'", "action='add' doGetItem='0'", "action='add' doGetItem='0'"));
            }

            strXml.Append("</augment>");

            XmlDocument augmentAsMeta = XML.CreateNewXMLDocument();
            augmentAsMeta.LoadXml(strXml.ToString());

            // Definitions the request already supplies under the same names are combined with the
            // generated ones in MergePropertyDefinitions instead of being duplicated.
            XmlNode itemRels = GetOrCreateRelationshipsTag(item);
            MergePropertyDefinitions(itemRels, augmentAsMeta.DocumentElement);
            // For example, the name "Part BOM" gives the table name PART_BOM.
            itemTypeTableName = GenerateTableName(name);

            //POST - Step 1: Create Column in ItemType to store table name - required as foundation for query below
            //NOTE: We do not use UpdateItem here because it would trigger checking of columns which is not right yet
            InnovatorDatabase conn = CCO.DB.InnDatabase;
            // The instance_data column of the ItemType row receives the table name through a
            // parameterized UPDATE, using the ItemType table name that the connection resolves.
            InnovatorDBCommandParameterCollection cmd = new InnovatorDBCommandParameterCollection();

            const string sql_templ1 = "UPDATE {0} SET [INSTANCE_DATA]=@instance_data WHERE [ID]=@id";
            string sql = String.Format(sql_templ1, conn.GetTableName("ItemType"));
            cmd.Add("@instance_data", InnovatorDataType.string_, itemTypeTableName);
            cmd.Add("@id", InnovatorDataType.item_, id);
            conn.ExecuteSQL(sql, cmd);

            //POST - Step 2: - Create the table
            conn.CreateTable(itemTypeTableName);

            // Versionable table-backed types get a nullable uniqueness helper column; polymorphic
            // types have no table rows of their own to constrain, so they are skipped.
            if (bIsVersionable && implementationType != ImplementationType.Polymorphic)
            {
                //POST - Step 3: Create the Unique Constraint Helper on table
                InnovatorDBColumn uniqHelper = new InnovatorDBColumn("ARAS:UNIQUENESS_HELPER", InnovatorDataType.item_);
                uniqHelper.Nullable = true;
                CCO.DB.InnDatabase.AddColumn(itemTypeTableName, uniqHelper);
            }
            // Reordering runs last, after every generated property has been merged in.
            ReorganizeRelationships(itemRels, CCO);
        }

        /// <summary>
        /// Rebuilds the Relationships element in three groups. First come the Property items whose
        /// names match Constants.SystemProperties, other than related_id. Next come the remaining
        /// Property items, related_id among them, and then every non-Property item. Each group
        /// keeps its original order, so S1, C1, related_id, S2, View becomes S1, S2, C1,
        /// related_id, View.
        /// </summary>
        static private void ReorganizeRelationships(XmlNode itemRels, CallContext CCO)
        {
            //separate the parts of the relationships element and then put the parts together in the proper order
            XmlDocument itemRelsDoc = XML.CreateNewXMLDocument();
            // Works on a separate copy, because RemoveAll below empties the live element and the
            // node lists must still have their source nodes.
            itemRelsDoc.LoadXml(itemRels.OuterXml);

            XmlNodeList relPropNodes = itemRelsDoc.DocumentElement.SelectNodes("Item[@type='Property']");

            List<XmlNode> relPropNodesOut = new List<XmlNode>(); //NOTE: system properties are placed first, other properties are placed after them
            XmlNodeList allOtherRelationshipNodes = itemRelsDoc.DocumentElement.SelectNodes("Item[not(@type='Property')]");

            // RemoveAll also drops the attributes of the Relationships element itself, and the
            // nodes re-added below are imports from the copy.
            itemRels.RemoveAll();
            foreach (XmlNode relPropNodeElem in relPropNodes)
            {
                // Each node is imported into the item's document first, since AppendChild rejects
                // nodes owned by another document.
                XmlNode itemImport = itemRels.OwnerDocument.ImportNode(relPropNodeElem, true);
                string name = CCO.XML.GetItemProperty(itemImport, "name");
                // related_id is held back with the non-system properties even when the
                // system-property pattern matches it, so it follows them instead of leading.
                if (!Constants.SystemProperties.IsMatch(name) || string.Equals(name, "related_id", StringComparison.Ordinal))
                { 
                    relPropNodesOut.Add(itemImport);
                    continue;
                }

                itemRels.AppendChild(itemImport);
            }

            foreach (XmlNode nodeProperty in relPropNodesOut)
            {
                itemRels.AppendChild(nodeProperty);
            }

            foreach (XmlNode relNode in allOtherRelationshipNodes)
            {
                XmlNode itemImport = itemRels.OwnerDocument.ImportNode(relNode, true);
                itemRels.AppendChild(itemImport);
            }
        }

        /// <summary>
        /// Fills the defaults before validating, so an omitted implementation type, source access
        /// flag or discipline gets a value rather than failing the check.
        /// </summary>
        internal override void BeforeAdd(XmlElement item, XmlDocument errorDom, CallContext CCO)
        {
            base.BeforeAdd(item, errorDom, CCO);

            // The order matters only for the versioning step: its default depends on
            // is_versionable and is_relationship, and neither is changed by the two calls before
            // it.
            Set_implementation_type_BeforeAdd(item);
            Set_use_src_access_BeforeAdd(item);
            Set_versioning_discipline_BeforeAdd(item);

            // This is required for some desktops, but better to throw an error sooner, not later, to avoid loss of developer time
            CombinationOfIsVersionableIsRelationshipVersioningDiscipline combination = new CombinationOfIsVersionableIsRelationshipVersioningDiscipline();
            combination.IsRelationship = GetIsRelationship(item);
            combination.IsVersionable = GetIsVersionable(item);
            combination.VersioningDiscipline = GetVersioningDiscipline(item);
            combination.AssertIsValid();
        }

        /// <summary>
        /// Reconciles an ItemType update with its stored row. It validates the resulting versioning
        /// settings and renames the table and its records when the name changes. It adds or removes
        /// relationship and versioning properties when those flags flip, then refreshes
        /// classifications when the class structure is sent.
        /// </summary>
        override internal void BeforeUpdate(
            UpdateItemInstructions instructions, 
            XmlElement item, 
            UpdatedItemInfoFromDb itemInfoFromDb,
            CallContext cco)
        {
            base.BeforeUpdate(instructions, item, itemInfoFromDb, cco);

            // The cast holds because CreateUpdatedItemInfoFromDb in this class builds the object,
            // using the extra columns selected by GetColumnsToSelectFromInstanceTableBeforeUpdate.
            UpdatedItemTypeInfoFromDb typeItemTypeInfoFromDb = (UpdatedItemTypeInfoFromDb)itemInfoFromDb;

            string name = typeItemTypeInfoFromDb.name;
            string oldTableName = typeItemTypeInfoFromDb.instance_data;
            bool oldIsRelationship = typeItemTypeInfoFromDb.is_relationship;
            bool oldIsVersionable = typeItemTypeInfoFromDb.is_versionable;

            // Each flag comes from the request when the request sends it; otherwise the stored
            // value is kept, so a partial update does not reset it.
            bool newIsRelationship = false;
            if (XML.ItemPropertyExists(item, "is_relationship"))
            {
                newIsRelationship = GetIsRelationship(item);
            }
            else
            {
                newIsRelationship = oldIsRelationship;
            }

            bool newIsVersionable = false;
            if (XML.ItemPropertyExists(item, "is_versionable"))
            {
                newIsVersionable = GetIsVersionable(item);
            }
            else
            {
                newIsVersionable = oldIsVersionable;
            }

            // Turning versioning off, or leaving it off, clears the discipline on the request
            // item, so a stale discipline is never saved for a non-versionable type.
            if (newIsVersionable == false)
            {
                XML.SetItemPropertyNullInternal(item, VersioningDisciplinePropertyName, true);
            }

            VersioningDisciplineType versioningDiscipline = VersioningDisciplineType.None;
            // The discipline is read from the request when present (which includes the value just
            // cleared above) and otherwise taken from the stored row.
            if (XML.ItemPropertyExists(item, VersioningDisciplinePropertyName))
            {
                versioningDiscipline = GetVersioningDiscipline(item);
            }
            else
            {
                versioningDiscipline = typeItemTypeInfoFromDb.versioning_discipline;
            }

            // Validation uses the effective values after the update, for example a stored
            // versionable relationship that keeps Baseline passes, while switching it to Automatic
            // throws.
            CombinationOfIsVersionableIsRelationshipVersioningDiscipline combination = new CombinationOfIsVersionableIsRelationshipVersioningDiscipline();
            combination.IsRelationship = newIsRelationship;
            combination.IsVersionable = newIsVersionable;
            combination.VersioningDiscipline = versioningDiscipline;
            combination.AssertIsValid();

            //Following code will handle the case when the table name has to be changed due to ItemType name change
            string tableName = oldTableName;
            string itemTypeId = itemInfoFromDb.id;
            InnovatorDatabase conn = cco.DB.InnDatabase;

            // A request without a name element keeps the stored name, so the comparison below sees
            // no change and no rename happens.
            string curNode_name = XML.GetNodeElement(item, Constants.DomProperty.Name); //may be null, it's ok

            if (curNode_name == null)
            {
                curNode_name = name;
            }

            if (curNode_name != name)
            { //ItemType name is being updated; rename the table
                // The new table name follows the same rule as on add, for example "Old Name" to
                // "New Name" renames OLD_NAME to NEW_NAME.
                string newTableName = GenerateTableName(curNode_name);

                tableName = newTableName;

                //try changing tablename here; it cannot (at the moment) happen in SQL trigger because we cannot pass the new table name e.g. in deleted functionality
                try
                {
                    // Any failure of the rename is wrapped in a server exception whose detail
                    // carries the original message, which stops the update before the rows below
                    // are changed.
                    conn.RenameTable(oldTableName, newTableName);
                }
                catch (Exception ex)
                { 
                    string errMsg = cco.ErrorLookup.Lookup("BeforeItemTypeUpdate_InternalErrorRenameFailed");
                    var errDom = XML.CreateNewXMLDocument();
                    XML.SetErrorMessage(errDom, FaultCodes.Aras_GeneralServerFault, errMsg, "UpdateItem: BeforeItemTypeUpdate: Renaming failed (" + ex.Message + ")");
                    throw new InnovatorServerException(errDom);
                }

                // Stores the new table name and the new name on the ItemType row directly with
                // parameterized SQL.
                string itemTypeTableName = conn.GetTableName("ITEMTYPE"); 

                string sql = null;
                sql = " UPDATE " + itemTypeTableName + " SET instance_data = @newTableName, name = @newName " +
                        " WHERE id = @id";

                InnovatorDBCommandParameterCollection cmd = new InnovatorDBCommandParameterCollection();
                cmd.Add("@id", InnovatorDataType.item_, itemTypeId);
                cmd.Add("@newTableName", InnovatorDataType.string_, newTableName);
                cmd.Add("@newName", InnovatorDataType.string_, curNode_name);

                conn.ExecuteSQL(sql, cmd);

                //POST Processing: if we are a relationship itemtype then we need to keep the RelationshipType name in sync with the ItemType name
                if (oldIsRelationship)
                {
                    string relationshipTypeTable = conn.GetTableName("RELATIONSHIPTYPE");
                    sql = " UPDATE " + relationshipTypeTable +
                          " SET name = @newName " +
                          " WHERE relationship_id = @id";

                    // The parameter collection is reused, so it is cleared before each new
                    // statement to drop the previous parameters.
                    cmd.Clear();
                    cmd.Add("@newName", InnovatorDataType.string_, curNode_name);
                    cmd.Add("@id", InnovatorDataType.item_, itemTypeId);
                    conn.ExecuteSQL(sql, cmd);

                    sql = " SELECT id " +
                          " FROM " + relationshipTypeTable +
                          " WHERE relationship_id = @id";

                    cmd.Clear();
                    cmd.Add("@id", InnovatorDataType.item_, itemTypeId);
                    InnovatorDataSet relationshipTypeResult = conn.ExecuteSelectCommand(sql, cmd); //RelationshipType ID is necessary only to clear cache

                    string relationshipTypeId = Convert.ToString(relationshipTypeResult[Constants.DomProperty.Id]);
                    cco.Cache.ClearCachedItemInternal("RelationshipType", relationshipTypeId);
                }
            }

            // Only an actual flip of is_relationship acts: turning it off deletes the
            // RelationshipType, and turning it on adds the RelationshipType and the relationship
            // system properties.
            if (oldIsRelationship != newIsRelationship)
            {
                if (oldIsRelationship && !newIsRelationship)
                {
                    DeleteRelationshipSpecificSystemProperties(itemTypeId, conn, cco.DeleteItem);
                }
                else if (!oldIsRelationship && newIsRelationship)
                {
                    AddRelationshipSpecificSystemProperties(item, itemTypeId, curNode_name, cco.AddItem);
                }
            }

            // On a flip of is_versionable, the three date properties are built with where clauses
            // that address this ItemType's existing Property rows by name, rather than with an add
            // action.
            if (oldIsVersionable != newIsVersionable)
            {
                string augment = string.Format(CultureInfo.InvariantCulture, "<augment xmlns:{0}='{1}'>", Constants.Namespaces.I18nPrefix, Constants.Namespaces.I18nNamespace)
                               + GetXmlForSpecificPropertiesOfVersionableItemType("where=\"source_id='" + itemTypeId + "' AND name='release_date'\"",
                                                                                     "where=\"source_id='" + itemTypeId + "' AND name='effective_date'\"",
                                                                                     "where=\"source_id='" + itemTypeId + "' AND name='superseded_date'\"")
                               + "</augment>";


                XmlDocument afsDom = XML.CreateNewXMLDocument();
                afsDom.LoadXml(augment);
                XmlNodeList childNodes = afsDom.DocumentElement.SelectNodes("Item");

                string action = string.Empty;
                // Turning versioning off loads each of the three Property nodes alone into a
                // document and hands it to the delete proxy.
                if (oldIsVersionable && !newIsVersionable)
                {
                    XmlDocument errDom = XML.CreateNewXMLDocument();
                    action = "delete";
                    foreach (XmlElement node in childNodes)
                    {
                        errDom.LoadXml(node.OuterXml);
                        cco.DeleteItem.DeleteItem(errDom);
                    }
                }
                else if (!oldIsVersionable && newIsVersionable)
                {
                    // Turning versioning on queues the three properties as merges under
                    // Relationships, so they are created or updated together with the rest of the
                    // request.
                    action = "add";

                    XmlNode relationships = GetOrCreateRelationshipsTag(item);

                    foreach (XmlElement node in childNodes)
                    {
                        node.SetAttribute("action", "merge");

                        // Add the node to the Item element...
                        relationships.AppendChild(relationships.OwnerDocument.ImportNode(node, true));
                    }
                }

                // Only the implementation type sent in the request is checked, with an ordinal
                // comparison to "polymorphic"; when the request omits it, the table DDL below
                // still runs.
                if (!string.Equals("polymorphic", XML.GetNodeElement(item, Constants.DomProperty.ImplementationType), StringComparison.Ordinal))
                {
                    if (action == "add")
                    {
                        // The helper column is added first, and then the uniqueness helper and the
                        // version unique constraint are built on the table.
                        InnovatorDBColumn uniqHelper = new InnovatorDBColumn("ARAS:UNIQUENESS_HELPER", InnovatorDataType.item_);
                        uniqHelper.Nullable = true;
                        cco.DB.InnDatabase.AddColumn(tableName, uniqHelper);
                        cco.DB.InnDatabase.AddUniquenessHelperFromUniqueConstraint(tableName);
                        cco.DB.InnDatabase.AddVersionUniqueConstraint(tableName);
                    }
                    else if (action == "delete")
                    {
                        // Removal runs roughly in reverse: the helper is detached from the unique
                        // constraint before its column is dropped, and the version constraint goes
                        // last.
                        cco.DB.InnDatabase.DropUniquenessHelperFromUniqueConstraint(tableName);
                        cco.DB.InnDatabase.DropColumn(tableName, "ARAS:UNIQUENESS_HELPER");
                        cco.DB.InnDatabase.DropVersionUniqueConstraint(tableName);
                    }
                }
            }

            // When the class structure is sent, the class path on Property, ItemType Life Cycle
            // and Can Add rows and the form classification on View rows are updated. Existing
            // instances are updated after that.
            if (XML.ItemPropertyExists(item, Constants.DomProperty.ClassStructure))
            {
                ItemTypeClassStructureUpdateHandler handler = new ItemTypeClassStructureUpdateHandler(cco, item);
                handler.UpdateClassification("Property", Constants.DomProperty.ClassPath);
                handler.UpdateClassification("ItemType Life Cycle", Constants.DomProperty.ClassPath);
                handler.UpdateClassification("Can Add", Constants.DomProperty.ClassPath);
                handler.UpdateClassification("View", Constants.DomProperty.FormClassification);
                handler.UpdateInstancesOfItem();
            }
        }

        /// <summary>
        /// Runs after the update for each affected ItemType id. It nulls saved column order and
        /// widths in the grid layout tables, when those types are cached, and clears cached
        /// RelationshipTypes linked to the ItemType.
        /// </summary>
        internal override void AfterUpdate(IEnumerable<string> idsToUpdate, IInnovatorDatabase innovatorDatabase,
            IErrorLookup errorLookup, Cache cache)
        {
            //POST Processing: if we are the type for which saved views exist then we need to clear the data
            foreach (var itemTypeId in idsToUpdate)
            {
                InnovatorDBCommandParameterCollection cmd = new InnovatorDBCommandParameterCollection();

                // Item grid layouts are matched directly by item_type_id.
                const string sql_templ1 = " UPDATE {0} SET [col_order]=NULL, [col_widths] = NULL " +
                                          " WHERE [item_type_id] = @id";

                string sql = "";
                // A layout type that the cache cannot find is skipped, so a server without it
                // simply gets no statement for that table.
                var itemGridLayoutType = cache.TryGetItemTypeFromCache(CriteriaType.Name, "Core_ItemGridLayout");
                if (itemGridLayoutType != null)
                {
                    sql = String.Format(sql_templ1, innovatorDatabase.GetTableName(itemGridLayoutType));
                }

                // Relationship grid layouts are matched through RelationshipType rows whose
                // related_id is this ItemType, and they also lose search_vis.
                const string sql2_templ1 = " UPDATE {0} SET [col_order]=NULL, [col_widths] = NULL, [search_vis] = NULL "
                                           + " WHERE [rel_type_id] IN (SELECT [id] FROM {1} WHERE [related_id] = @id)";
                
                var relGridLayoutType =
                    cache.TryGetItemTypeFromCache(CriteriaType.Name, "Core_RelGridLayout");
                if (relGridLayoutType != null)
                {
                    // When both layout types exist, the statements are joined with a semicolon and
                    // run as one batch sharing the single @id parameter.
                    if (sql.Length > 0)
                    {
                        sql = sql + ";";
                    }

                    sql = sql + String.Format(sql2_templ1, innovatorDatabase.GetTableName(relGridLayoutType),
                              innovatorDatabase.GetTableName("RELATIONSHIPTYPE"));
                }

                // With neither layout type cached the SQL stays empty and no command is sent.
                if (sql.Length > 0)
                {
                    cmd.Clear();
                    cmd.Add("@id", InnovatorDataType.item_, itemTypeId);
                    innovatorDatabase.ExecuteSQL(sql, cmd);
                }


                //Should clean cache.

                var stack = new Stack<string>();

                // RelationshipType ids come from both cache lists for this ItemType; a null list
                // adds nothing, and an id found in both lists is simply cleared twice.
                var remToList = cache.GetRelTypesListFromCache(itemTypeId, true);
                
                if (remToList != null)
                {
                    for (int i = 0; i <= remToList.Count - 1; i++)
                    {
                        stack.Push(remToList[i].Id);
                    }
                }
                var usedByList = cache.GetUsedasRelTypesListFromCache(itemTypeId);

                if (usedByList != null)
                {

                    for (int i = 0; i <= usedByList.Count - 1; i++)
                    {
                        stack.Push(usedByList[i].Id);
                    }
                }

                // Pop order does not matter; the loop only empties the stack, clearing each listed
                // RelationshipType from the cache.
                while (stack.Count > 0)
                {
                    cache.ClearCachedItemInternal("RelationshipType", stack.Pop());
                }
            }
        }

        /// <summary>
        /// Factory used by the base update flow so the stored row is read into the
        /// ItemType-specific type that BeforeUpdate casts to.
        /// </summary>
        internal override UpdatedItemInfoFromDb CreateUpdatedItemInfoFromDb(InnovatorDataSet dataSet)
        {
            return new UpdatedItemTypeInfoFromDb(dataSet);
        }

        /// <summary>
        /// Finds the RelationshipType bound to the ItemType id and deletes it through the proxy
        /// with preserveItemType='1'. When no row matches, nothing is deleted, and only the first
        /// row is read.
        /// </summary>
        private static void DeleteRelationshipSpecificSystemProperties(string id, IInnovatorDatabase conn, IDelete deleteItemProxy)
        {
            //delete the RelationshipType
            string relationshipTypeTable = conn.GetTableName("RELATIONSHIPTYPE");
            string sql = " SELECT id " +
                  " FROM " + relationshipTypeTable +
                  " WHERE relationship_id=@id";

            var cmd = new InnovatorDBCommandParameterCollection();
            cmd.Add("@id", InnovatorDataType.item_, id);
            InnovatorDataSet dataSet = conn.ExecuteSelectCommand(sql, cmd);
            if (!dataSet.Eof)
            {
                string relationshipTypeId = Convert.ToString(dataSet["id"]);
                XmlDocument relationshipTypeDom = XML.CreateNewXMLDocument();
                relationshipTypeDom.LoadXml("<Item type='RelationshipType' action='delete' id='" + relationshipTypeId + "' preserveItemType='1' />");
                deleteItemProxy.DeleteItem(relationshipTypeDom);
            }
        }

        /// <summary>
        /// Replaces only spaces with underscores and uppercases using invariant culture, for
        /// example "My Part" becomes MY_PART; a null name throws.
        /// </summary>
        internal static string GenerateTableName(string itemTypeName)
        {
            return itemTypeName.Replace(" ", "_").ToUpper(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Extends the base pre-update select list with the columns BeforeUpdate needs from the
        /// ItemType row. Each column is aliased to the name the info object reads.
        /// </summary>
        internal override string GetColumnsToSelectFromInstanceTableBeforeUpdate(IInnovatorDatabase conn,
            string instanceTableAlias)
        {
            string selectList = base.GetColumnsToSelectFromInstanceTableBeforeUpdate(conn, instanceTableAlias);

            // Format slot 1 is the null-substitution function name that the connection supplies,
            // applied with '0' as fallback so a null is_relationship or is_versionable reads as
            // false.
            selectList = selectList + string.Format(CultureInfo.InvariantCulture, ",\r\n" +
"{0}.name name,\r\n" +
"{0}.instance_data instance_data,\r\n" +
"{1}({0}.is_relationship,'0') is_relationship,\r\n" +
"{1}({0}.is_versionable,'0') is_versionable,\r\n" +
"{0}.manual_versioning versioning_discipline", instanceTableAlias, conn.sqlNull());
            return selectList;
        }

        /// <summary>
        /// True only for the exact string "1"; absent, empty or any other value gives false.
        /// </summary>
        static private bool GetIsRelationship(XmlNode item)
        {
            return string.Equals(XML.GetNodeElement(item, Constants.DomProperty.IsRelationship), "1", StringComparison.Ordinal);
        }
        static private bool GetIsVersionable(XmlElement item)
        {
            return string.Equals(XML.GetNodeElement(item, Constants.DomProperty.IsVersionable), "1", StringComparison.Ordinal);
        }
        /// <summary>
        /// The five lookups below resolve ItemType ids by name from the cache; they serve as data
        /// sources in the common property set.
        /// </summary>
        static private string GetItemTypeIdentityId(Cache cacheProxy)
        {
            return cacheProxy.GetItemTypeFromCache(CriteriaType.ItemTypeName, "Identity").Id;
        }
        static private string GetItemTypeLifeCycleStateId(Cache cacheProxy)
        {
            return cacheProxy.GetItemTypeFromCache(CriteriaType.ItemTypeName, "Life Cycle State").Id;
        }
        static private string GetItemTypePermissionId(Cache cacheProxy)
        {
            return cacheProxy.GetItemTypeFromCache(CriteriaType.ItemTypeName, "Permission").Id;
        }
        static private string GetItemTypeTeamId(Cache cacheProxy)
        {
            return cacheProxy.GetItemTypeFromCache(CriteriaType.ItemTypeName, "Team").Id;
        }
        static private string GetItemTypeUserId(Cache cacheProxy)
        {
            return cacheProxy.GetItemTypeFromCache(CriteriaType.ItemTypeName, "User").Id;
        }
        /// <summary>
        /// Returns the item's Relationships child, creating and appending an empty one when the
        /// item has none.
        /// </summary>
        static private XmlNode GetOrCreateRelationshipsTag(XmlNode item)
        {
            XmlNode relationshipsTag = item.SelectSingleNode("Relationships");
            if (relationshipsTag == null)
            {
                relationshipsTag = item.AppendChild(item.OwnerDocument.CreateElement("Relationships"));
            }
            return relationshipsTag;
        }
        /// <summary>
        /// Reads the discipline string from the request item and converts it with the base-class
        /// mapping.
        /// </summary>
        static private VersioningDisciplineType GetVersioningDiscipline(XmlNode item)
        {
            return ItemTypeInfo.StringToVersioningDisciplineType(XML.GetNodeElement(item, VersioningDisciplinePropertyName));
        }
        /// <summary>
        /// Builds the Property Items that every new ItemType receives. The id and config_id point
        /// at the new ItemType itself, and the other item properties point at the User, Identity,
        /// Life Cycle State, Permission and Team types. team_id is the last Item here, and
        /// MergePropertyDefinitions also depends on its presence.
        /// </summary>
        static private string GetXmlForCommonPropertiesOfAllItemTypes(string itemTypeId, Cache cacheProxy, string defaultLanguageCode)
        {
            string itemTypeIdentityId = GetItemTypeIdentityId(cacheProxy);
            string itemTypeLifecycleStateId = GetItemTypeLifeCycleStateId(cacheProxy);
            string itemTypeUserId = GetItemTypeUserId(cacheProxy);
            string itemTypePermissionId = GetItemTypePermissionId(cacheProxy);
            string itemTypeTeamId = GetItemTypeTeamId(cacheProxy);

            string augment = string.Format(CultureInfo.InvariantCulture,
                  "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>classification</name>"
                + "<{0}:label xml:lang='{2}'>Classification</{0}:label>"
                + "<data_type>string</data_type>"
                + "<stored_length>512</stored_length>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>keyed_name</name>"
                + "<data_type>string</data_type>"
                + "<stored_length>128</stored_length>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>1</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>id</name>"
                + "<data_type>item</data_type>"
                + "<data_source>" + itemTypeId + "</data_source>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>1</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>created_on</name>"
                + "<data_type>date</data_type>"
                + "<pattern>short_date_time</pattern>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>1</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>created_by_id</name>"
                + "<data_type>item</data_type>"
                + "<data_source>" + itemTypeUserId + "</data_source>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>owned_by_id</name>"
                + "<data_type>item</data_type>"
                + "<data_source>" + itemTypeIdentityId + "</data_source>"
                + "<readonly>0</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>managed_by_id</name>"
                + "<data_type>item</data_type>"
                + "<data_source>" + itemTypeIdentityId + "</data_source>"
                + "<readonly>0</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>modified_on</name>"
                + "<data_type>date</data_type>"
                + "<pattern>short_date_time</pattern>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>modified_by_id</name>"
                + "<data_type>item</data_type>"
                + "<data_source>" + itemTypeUserId + "</data_source>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>current_state</name>"
                + "<data_type>item</data_type>"
                + "<data_source>" + itemTypeLifecycleStateId + "</data_source>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>state</name>"
                + "<data_type>string</data_type>"
                + "<stored_length>32</stored_length>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>locked_by_id</name>"
                + "<data_type>item</data_type>"
                + "<data_source>" + itemTypeUserId + "</data_source>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>is_current</name>"
                + "<data_type>boolean</data_type>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>major_rev</name>"
                + "<data_type>string</data_type>"
                + "<stored_length>8</stored_length>"
                + "<readonly>0</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>minor_rev</name>"
                + "<data_type>string</data_type>"
                + "<stored_length>8</stored_length>"
                + "<readonly>0</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>is_released</name>"
                + "<{0}:label xml:lang='{2}'>Released</{0}:label>"
                + "<data_type>boolean</data_type>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>not_lockable</name>"
                + "<{0}:label xml:lang='{2}'>Not Lockable</{0}:label>"
                + "<data_type>boolean</data_type>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>" //not indexed because CSS tend to be very long
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>css</name>"
                + "<data_type>text</data_type>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>generation</name>"
                + "<data_type>integer</data_type>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>new_version</name>"
                + "<data_type>boolean</data_type>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>1</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>config_id</name>"
                + "<data_type>item</data_type>"
                + "<data_source>" + itemTypeId + "</data_source>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>1</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>permission_id</name>"
                + "<data_type>item</data_type>"
                + "<data_source>" + itemTypePermissionId + "</data_source>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>team_id</name>"
                + "<{0}:label xml:lang='{2}'>Team</{0}:label>"
                + "<data_type>item</data_type>"
                + "<data_source>" + itemTypeTeamId + "</data_source>"
                + "<readonly>0</readonly>"
                + "</Item>",
                    Constants.Namespaces.I18nPrefix, Constants.Namespaces.I18nNamespace, defaultLanguageCode);

            return augment;
        }
        /// <summary>
        /// Builds the visible, read-only itemtype list property for a polymorphic type; its data
        /// source is a nested add of a List named after the ItemType, so a new list is created with
        /// it.
        /// </summary>
        static private string GetXmlForSpecificPropertiesOfPolymorphicItemType(string itemTypeName, string defaultLanguageCode)
        {
            String augment = string.Format(CultureInfo.InvariantCulture,
                  "<Item type='Property' action='add' doGetItem='0'>"
                  + "<is_required>0</is_required>"
                  + "<is_indexed>0</is_indexed>"
                  + "<is_keyed>0</is_keyed>"
                  + "<is_hidden>0</is_hidden>"
                  + "<is_hidden2>0</is_hidden2>"
                  + "<name>itemtype</name>"
                  + "<{0}:label xml:lang='{1}'>ItemType</{0}:label>"
                  + "<data_type>list</data_type>"
                  + "<stored_length>64</stored_length>"
                  + "<readonly>1</readonly>"
                  + "<data_source><Item type='List' action='add'><name>" + itemTypeName + "</name></Item></data_source>"
                  + "</Item>", Constants.Namespaces.I18nPrefix, defaultLanguageCode);

            return augment;
        }
        /// <summary>
        /// Builds the four relationship system properties for a new type; unlike the update path,
        /// behavior points directly at the cached Item Behavior list id.
        /// </summary>
        static private string GetXmlForSpecificPropertiesOfRelationshipItemType(Cache cacheProxy)
        {
            string itemBehaviorId = cacheProxy.GetListFromCache("Item Behavior", CriteriaType.ListName).Id;

            string augment = string.Format(CultureInfo.InvariantCulture, "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>1</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>source_id</name>"
                + "<data_type>item</data_type>"
                + "<readonly>0</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>1</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>related_id</name>"
                + "<data_type>item</data_type>"
                + "<readonly>0</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>behavior</name>"
                + "<data_type>list</data_type>"
                + "<data_source>" + itemBehaviorId + "</data_source>"
                + "<stored_length>64</stored_length>"
                + "<readonly>0</readonly>"
                + "</Item>"
                + "<Item type='Property' action='add' doGetItem='0'>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>sort_order</name>"
                + "<data_type>integer</data_type>"
                + "<readonly>0</readonly>"
                + "</Item>",
                    Constants.Namespaces.I18nPrefix, Constants.Namespaces.I18nNamespace);

            return augment;
        }
        /// <summary>
        /// The three arguments are placed verbatim inside the opening tag of each Item, so the same
        /// template serves the add path (action attributes) and the update path (where clauses).
        /// </summary>
        static private string GetXmlForSpecificPropertiesOfVersionableItemType(string release_dateAttributes,
            string effective_dateAttributes, string superseded_dateAttributes)
        {
            string augment = string.Format(CultureInfo.InvariantCulture,
                  "<Item type='Property' {2}>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>release_date</name>"
                + "<{0}:label xml:lang='{1}'>Release Date</{0}:label>"
                + "<data_type>date</data_type>"
                + "<pattern>short_date_time</pattern>"
                + "<readonly>1</readonly>"
                + "</Item>"
                + "<Item type='Property' {3}>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>effective_date</name>"
                + "<{0}:label xml:lang='{1}'>Effective Date</{0}:label>"
                + "<data_type>date</data_type>"
                + "<pattern>short_date_time</pattern>"
                + "<readonly>0</readonly>"
                + "</Item>"
                + "<Item type='Property' {4}>"
                + "<is_required>0</is_required>"
                + "<is_indexed>0</is_indexed>"
                + "<is_keyed>0</is_keyed>"
                + "<is_hidden>1</is_hidden>"
                + "<is_hidden2>1</is_hidden2>"
                + "<name>superseded_date</name>"
                + "<{0}:label xml:lang='{1}'>Superseded Date</{0}:label>"
                + "<data_type>date</data_type>"
                + "<pattern>short_date_time</pattern>"
                + "<readonly>0</readonly>"
                + "</Item>",
                    Constants.Namespaces.I18nPrefix, I18nSessionContext.Current.GetDefaultLanguageCode(),
                    release_dateAttributes,
                    effective_dateAttributes,
                    superseded_dateAttributes);
            return augment;
        }

        /// <summary>
        /// Combines generated defaults with same-named Property items from the request. For a
        /// match, the request's id is kept and any child element missing from the default is copied
        /// in, while the default wins where both have an element. For example, a request keyed_name
        /// with stored_length 256 and a label keeps 128 from the default but gains the label.
        /// Unmatched defaults are appended.
        /// </summary>
        static private void MergePropertyDefinitions(XmlNode relationshipsTag, XmlNode defaultProperties)
        {
            //Move team_id to the last element in the relationship collection
            //fixes issue Property definition for column 'team_id' was not found during the define table rows phase of UpdateItem Unnesting
            XmlNode team_id_postion = defaultProperties.SelectSingleNode("Item[@type='Property'][name='team_id']");
            defaultProperties.RemoveChild(team_id_postion);
            defaultProperties.AppendChild(team_id_postion);

            XmlDocument relationshipsDoc = relationshipsTag.OwnerDocument;
            XmlDocument defaultPropertiesDoc = defaultProperties.OwnerDocument;
            XmlElement itemElement = null;

            XmlNodeList metadataPropertyItems = defaultProperties.SelectNodes("Item");
            foreach (XmlElement itemElementLoop in metadataPropertyItems)
            {
                itemElement = itemElementLoop;
                // Matches the request's Property by the default's name element; only the first
                // match is merged.
                XmlNode relationship_item = relationshipsTag.SelectSingleNode("Item[@type='Property'][name='" + XML.GetNodeElement(itemElement, Constants.DomProperty.Name) + "']");

                if (relationship_item != null)
                {
                    // Keeps the id attribute of the request's Property so the merged item still
                    // refers to the same row.
                    RescueNotNullProperty(itemElement, (XmlElement)relationship_item, Constants.DomProperty.Id, XmlNodeType.Attribute);
                    XmlNodeList relationshipPropertyItemTag = relationship_item.SelectNodes("*");
                    int int_relationshipPropertyItemTag = relationshipPropertyItemTag.Count;

                    for (int element_count = 0; element_count <= int_relationshipPropertyItemTag - 1; element_count++)
                    {
                        XmlNode node = relationshipPropertyItemTag[element_count];
                        // Presence is tested by element name only, so a request element that the
                        // default also has is dropped in favour of the default's value.
                        if (itemElement.SelectSingleNode(node.Name) == null)
                        {
                            itemElement.AppendChild(defaultPropertiesDoc.ImportNode(node, true));
                        }
                    }
                    //adding the node
                    relationshipsTag.ReplaceChild(relationshipsDoc.ImportNode(itemElement, true), relationship_item);
                }
                else
                {
                    relationshipsTag.AppendChild(relationshipsDoc.ImportNode(itemElement, true));
                }
            }
        }

        /// <summary>
        /// Copies an attribute from the old element to the new one when the old value is non-empty;
        /// any other node type, or an empty or absent value, leaves the new element untouched.
        /// </summary>
        static private void RescueNotNullProperty(XmlElement newElement, XmlElement oldElement, string propName, XmlNodeType type)
        {
            if (type != XmlNodeType.Attribute)
            {
                return;
            }
            var oldValue = oldElement.GetAttribute(propName);
            if (String.IsNullOrEmpty(oldValue))
            {
                return;
            }
            newElement.SetAttribute(propName, oldValue);
        }

        /// <summary>
        /// Holds one combination of the versioning flags and checks it: a versionable relationship
        /// allows only Baseline, a versionable non-relationship only Automatic or Manual, and a
        /// non-versionable type only None.
        /// </summary>
        private class CombinationOfIsVersionableIsRelationshipVersioningDiscipline
        {
            internal bool IsRelationship;
            internal bool IsVersionable;
            internal VersioningDisciplineType VersioningDiscipline;

            internal void AssertIsValid()
            {
                // Any other combination throws NotImplementedException, whose message names the
                // rejected discipline.
                bool throwNotImplementedException = false;
                string message = null;

                if (this.IsVersionable)
                {
                    if (this.IsRelationship)
                    {
                        if (this.VersioningDiscipline != VersioningDisciplineType.Baseline)
                        {
                            throwNotImplementedException = true;
                            message = "Support of \"" + this.VersioningDiscipline.ToString() + "\" versioning discipline for relationships is not implemented.";
                        }
                    }
                    else if (this.VersioningDiscipline != VersioningDisciplineType.Automatic && this.VersioningDiscipline != VersioningDisciplineType.Manual)
                    {
                        throwNotImplementedException = true;
                        message = "Support of \"" + this.VersioningDiscipline.ToString() + "\" versioning discipline for items is not implemented.";
                    }
                }
                else if (this.VersioningDiscipline != VersioningDisciplineType.None)
                {
                    throwNotImplementedException = true;
                    message = "Support of \"" + this.VersioningDiscipline.ToString() + "\" versioning discipline for not versionable items is not implemented.";
                }

                if (throwNotImplementedException)
                {
                    throw new NotImplementedException(message);
                }
            }
        }

        /// <summary>
        /// An absent or empty implementation type defaults to Table; an explicit value is left as
        /// sent.
        /// </summary>
        private static void Set_implementation_type_BeforeAdd(XmlElement item)
        {
            string implementation_type_Value = XML.GetNodeElement(item, Constants.DomProperty.ImplementationType);
            if (string.IsNullOrEmpty(implementation_type_Value))
            {
                XML.SetItemProperty(item, Constants.DomProperty.ImplementationType, ItemTypeInfo.ImplementationTypeToString(ImplementationType.Table));
            }
        }

        /// <summary>
        /// Sets use_src_access only when the request leaves it empty. A relationship gets "1",
        /// while is_dependent "1" overrides that with "0" for both relationship and
        /// non-relationship types. If neither applies, the property stays unset.
        /// </summary>
        private static void Set_use_src_access_BeforeAdd(XmlElement item)
        {
            bool isRelationship = GetIsRelationship(item);
            string use_src_access_Value = XML.GetNodeElement(item, Constants.DomProperty.UseSrcAccess);
            if (string.IsNullOrEmpty(use_src_access_Value))
            {
                if (isRelationship == true)
                {
                    use_src_access_Value = "1";
                }

                if (string.Equals(XML.GetNodeElement(item, Constants.DomProperty.IsDependent), "1", StringComparison.Ordinal))
                {
                    use_src_access_Value = "0";
                }

                if (!string.IsNullOrEmpty(use_src_access_Value))
                {
                    XML.SetItemProperty(item, Constants.DomProperty.UseSrcAccess, use_src_access_Value);
                }
            }
        }

        /// <summary>
        /// A versionable type without a discipline gets Baseline when it is a relationship and
        /// Automatic otherwise, and an explicit discipline is kept. A non-versionable type has its
        /// discipline cleared to null.
        /// </summary>
        private static void Set_versioning_discipline_BeforeAdd(XmlElement item)
        {
            bool isVersionable = GetIsVersionable(item);
            if (isVersionable == true)
            {
                VersioningDisciplineType versioning_discipline_Current = GetVersioningDiscipline(item);
                if (versioning_discipline_Current == VersioningDisciplineType.None)
                {
                    bool is_relationship = GetIsRelationship(item);
                    VersioningDisciplineType versioning_discipline_New = VersioningDisciplineType.None;
                    if (is_relationship == true)
                    {
                        versioning_discipline_New = VersioningDisciplineType.Baseline;
                    }
                    else
                    {
                        versioning_discipline_New = VersioningDisciplineType.Automatic;
                    }

                    XML.SetItemProperty(item, VersioningDisciplinePropertyName, ItemTypeInfo.VersioningDisciplineTypeToString(versioning_discipline_New));
                }
            }
            else
            {
                XML.SetItemPropertyNullInternal(item, VersioningDisciplinePropertyName, true);
            }
        }
    }
}
