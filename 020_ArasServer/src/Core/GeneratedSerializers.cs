/*
 * Applies type-specific rules when items of certain types are added or updated, and carries
 * class-structure renames through to the data that uses them. The access hook copies a granted
 * can_get onto can_discover. The allowed-permission hook queues a permission check on the source
 * item when its default flag turns on or off. The class-structure handler does its work in its
 * constructor: it loads the stored class tree, diffs it against the incoming tree by node id, and
 * keeps that list of changes for UpdateInstancesOfItem and UpdateClassification, which callers run
 * afterwards. The snapshot classes read the stored columns of an item being updated into typed
 * fields.
 */
namespace Aras.Server.Core {

    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Globalization;
    using System.Text;
    using System.Xml;
    using System.Xml.XPath;
    using Microsoft.VisualBasic.CompilerServices;


    /// <summary>
    /// Runs the base add and update hooks first, then adjusts the incoming item, so base processing
    /// sees the fields as sent.
    /// </summary>
    [Serializable]
    public class ItemTypeAccessInfo : ItemTypeInfo {

        internal ItemTypeAccessInfo(IInnovatorDataSet itemTypeDs, IInnovatorDataSet lifecycleAndCanAddDs, IInnovatorDataSet morphaeDs)
            : base(itemTypeDs, lifecycleAndCanAddDs, morphaeDs) {
        }

        internal override void BeforeAdd(XmlElement item, XmlDocument errorDom, CallContext callContext) {
            base.BeforeAdd(item, errorDom, callContext);
            SetCanDiscoverPropertyForAccessIfNeed(item);
        }

        internal override void BeforeUpdate(UpdateItemInstructions instructions, XmlElement item, UpdatedItemInfoFromDb itemInfoFromDb, CallContext cco) {
            base.BeforeUpdate(instructions, item, itemInfoFromDb, cco);
            SetCanDiscoverPropertyForAccessIfNeed(item);
        }

        /// <summary>
        /// Changes the item only when both can_get and can_discover elements are present. With
        /// can_get "1", can_discover is set to "1". Any other can_get value leaves can_discover as
        /// sent, so this rule can grant discover but never clears it.
        /// </summary>
        private static void SetCanDiscoverPropertyForAccessIfNeed(XmlNode item) {
            XmlNode canGet = item.SelectSingleNode("can_get");
            if (canGet == null) {
                return;
            }
            if (string.Equals(canGet.InnerText, "1", StringComparison.OrdinalIgnoreCase)) {
                XmlNode canDiscover = item.SelectSingleNode("can_discover");
                if (canDiscover != null) {
                    canDiscover.InnerText = "1";
                }
            }
        }
    }

    [Serializable]
    public class ItemTypeAllowedPermissionInfo : ItemTypeInfo {

        internal ItemTypeAllowedPermissionInfo(IInnovatorDataSet itemTypeDs, IInnovatorDataSet lifecycleAndCanAddDs, IInnovatorDataSet morphaeDs)
            : base(itemTypeDs, lifecycleAndCanAddDs, morphaeDs) {
        }

        /// <summary>
        /// On add, only a record flagged is_default "1" queues a check on its source item, and it
        /// passes "1". Non-default adds queue nothing.
        /// </summary>
        internal override void BeforeAdd(XmlElement item, XmlDocument errorDom, CallContext callContext) {
            base.BeforeAdd(item, errorDom, callContext);
            string isDefault = XML.GetNodeElement(item, "is_default");
            if (string.Equals(isDefault, "1", StringComparison.Ordinal)) {
                string sourceId = XML.GetNodeElement(item, "source_id");
                callContext.Transaction.TransactionAddPermissionToCheckInternal(sourceId, isDefault);
            }
        }

        /// <summary>
        /// Reads the stored is_default so that only a change of the flag queues a check: 0 to 1
        /// passes "1", 1 to 0 passes "0", and an unchanged flag queues nothing. An update that
        /// omits is_default counts as not default, so a stored default row updated without the flag
        /// queues "0".
        /// </summary>
        internal override void BeforeUpdate(UpdateItemInstructions instructions, XmlElement item, UpdatedItemInfoFromDb itemInfoFromDb, CallContext cco) {
            base.BeforeUpdate(instructions, item, itemInfoFromDb, cco);
            IInnovatorDatabase database = cco.DB.InnDatabase;
            string id = cco.XML.GetNotEmptyId(item);
            ItemCriteria criteria = new ItemCriteria(cco.ErrorLookup, "id", new string[] { id });
            InnovatorDataSet dataSet = DB.GetItemInfoFromDatabase(database, cco.ErrorLookup, this, new string[] { "is_default" }, criteria);
            // Falls back to false when the column has no value. Conversions.ToBoolean reads
            // numeric text, so "1" gives true and "0" gives false.
            bool wasDefault = Conversions.ToBoolean(dataSet["is_default", false]);
            string sourceId = XML.GetNodeElement(item, "source_id");
            bool isDefault = string.Equals(XML.GetNodeElement(item, "is_default"), "1", StringComparison.Ordinal);
            if (isDefault && !wasDefault) {
                cco.Transaction.TransactionAddPermissionToCheckInternal(sourceId, "1");
            }
            if (!isDefault && wasDefault) {
                cco.Transaction.TransactionAddPermissionToCheckInternal(sourceId, "0");
            }
        }
    }

    /// <summary>
    /// Renames class paths across an item type's data. It compares the stored class_structure with
    /// the incoming one, records every node whose path moved or that was deleted, and rewrites
    /// matching classification values in the instance table and on relationship rows.
    /// </summary>
    internal class ItemTypeClassStructureUpdateHandler {

        /// <summary>
        /// Staging column that holds the rewritten classification values before they are copied
        /// back. The length of 512 caps the text that can be staged.
        /// </summary>
        private const string _TempColumnName = "classification_tmp_column";
        private const int _TempColumnLength = 512;

        private XmlElement item;
        private XmlElement dbItem;
        private ItemTypeInfo typeinfo;
        private string itemId;
        private CallContext CCO;
        private string dbItemName;
        private string newItemName;
        /// <summary>
        /// Caches the stored class_structure text. The constructor reads it twice, through
        /// GetClassStructureFromItemOrFromDB and then BuildListOfChanges, and the cache avoids a
        /// second query when the stored value is not empty.
        /// </summary>
        private string oldClassStructureXML;
        private List<ChangeStructure> listOfChanges;
        /// <summary>
        /// Holds the names of the ancestors of the node being visited while GetXpathIdPairs
        /// recurses, so each node's full path can be built.
        /// </summary>
        private readonly Stack<string> xpathNameStack = new Stack<string>();

        /// <summary>
        /// The order of steps matters. itemId and CCO must be set before GetItemFromDB, because the
        /// request uses them. listOfChanges must exist before BuildListOfChanges fills it. When the
        /// incoming item has no name, the stored name is used.
        /// </summary>
        internal ItemTypeClassStructureUpdateHandler(CallContext CCO, XmlElement item) {
            this.item = item;
            itemId = CCO.XML.GetNotEmptyId(item);
            this.CCO = CCO;
            dbItem = GetItemFromDB();
            dbItemName = XML.GetNodeElement(dbItem, "name");
            newItemName = XML.GetNodeElement(item, "name");
            // typeinfo supplies Instance_data, the table whose classification column
            // UpdateInstancesOfItem rewrites.
            typeinfo = ItemTypeInfo.Create(itemId, CCO.DB.InnDatabase);
            if (newItemName == null) {
                newItemName = dbItemName;
            }
            listOfChanges = new List<ChangeStructure>();
            string newClassStructure = GetClassStructureFromItemOrFromDB();
            BuildListOfChanges(newClassStructure);
        }

        /// <summary>
        /// Base get request for this ItemType by id. Callers replace the select attribute when they
        /// need other columns.
        /// </summary>
        private XmlDocument CreateBaseRequestForItemType() {
            XmlDocument request = XML.CreateNewXMLDocument("<Item />");
            request.DocumentElement.SetAttribute("type", "ItemType");
            request.DocumentElement.SetAttribute("id", itemId);
            request.DocumentElement.SetAttribute("select", "name,instance_data");
            request.DocumentElement.SetAttribute("action", "get");
            return request;
        }

        private XmlElement GetItemFromDB() {
            XmlDocument request = CreateBaseRequestForItemType();
            XmlDocument response = XML.CreateNewXMLDocument();
            CCO.DB.GetItemInternal(request, response);
            return CCO.XML.GetNotNullRequestItem(response);
        }

        /// <summary>
        /// Fetches the relName relationships of this ItemType, selecting only the classification
        /// property. The OR block pairs an "is not null" condition with an "ne" condition on empty
        /// text, so rows that carry a classification value are returned.
        /// </summary>
        private void GetItemRelationshipsWithClassification(XmlDocument outDom, string relName, string classificationPropertyName) {
            XmlDocument request = CreateBaseRequestForItemType();
            request.DocumentElement.SetAttribute("select", classificationPropertyName);
            XmlElement orElement = request.CreateElement("OR");
            XmlElement condition = request.CreateElement(classificationPropertyName);
            condition.SetAttribute("condition", "is not null");
            orElement.AppendChild(condition);
            condition = request.CreateElement(classificationPropertyName);
            condition.SetAttribute("condition", "ne");
            orElement.AppendChild(condition);
            request.DocumentElement.AppendChild(orElement);
            request.DocumentElement.SetAttribute("relName", relName);
            CCO.GetItem.GetItemRelationshipsInternal(request, outDom);
        }

        /// <summary>
        /// With no structure, a lone root class with a fresh id is used. None of the stored node
        /// ids then appear in the new tree, so every stored node is recorded as deleted.
        /// </summary>
        private XmlDocument GetNotNullClassStructure(string classStructure) {
            XmlDocument document = XML.CreateNewXMLDocument();
            if (string.IsNullOrEmpty(classStructure)) {
                classStructure = string.Format(CultureInfo.InvariantCulture, "<class id='{0}'/>", CCO.Utilities.NewId());
            }
            document.LoadXml(classStructure);
            return document;
        }

        /// <summary>
        /// Walks the tree depth-first and maps each non-root node's id to the slash-joined names
        /// from the top level down. For example, root &gt; A(id 1) &gt; B(id 2) yields 1 -&gt; "A"
        /// and 2 -&gt; "A/B". A repeated id makes Dictionary.Add throw.
        /// </summary>
        private Dictionary<string, string> GetXpathIdPairs(XmlNode element, Dictionary<string, string> result) {
            if (result == null) {
                result = new Dictionary<string, string>();
            }
            // The root is the element whose parent is the document itself. It has no name in any
            // path.
            bool isNotRoot = !element.ParentNode.Equals(element.OwnerDocument);
            if (isNotRoot) {
                xpathNameStack.Push(element.Attributes["name"].Value);
                string[] names = xpathNameStack.ToArray();
                string id = element.Attributes["id"].Value;
                StringBuilder path = new StringBuilder();
                // Stack.ToArray lists the most recent push first, so the loop runs backwards to
                // start the path at the outermost name.
                for (int index = names.Length - 1; index >= 0; index--) {
                    if (index != names.Length - 1) {
                        path.Append("/");
                    }
                    path.Append(names[index]);
                }
                result.Add(id, path.ToString());
            }
            for (int childIndex = 0; childIndex < element.ChildNodes.Count; childIndex++) {
                GetXpathIdPairs(element.ChildNodes[childIndex], result);
            }
            // Pops after the children are done, so sibling nodes do not inherit this node's name.
            if (isNotRoot) {
                xpathNameStack.Pop();
            }
            return result;
        }

        /// <summary>
        /// Returns null when nothing is stored. Otherwise it parses the cached text into a new
        /// document on each call.
        /// </summary>
        private XmlDocument GetClassStructureFromDB() {
            if (string.IsNullOrEmpty(oldClassStructureXML)) {
                XmlDocument request = CreateBaseRequestForItemType();
                XmlDocument response = XML.CreateNewXMLDocument();
                request.DocumentElement.SetAttribute("select", "class_structure");
                CCO.GetItem.GetItemInternal(request, response);
                XmlElement resultItem = CCO.XML.GetNotNullRequestItem(response);
                oldClassStructureXML = XML.GetNodeElement(resultItem, "class_structure");
                if (string.IsNullOrEmpty(oldClassStructureXML)) {
                    return null;
                }
            }
            XmlDocument classStructure = XML.CreateNewXMLDocument();
            classStructure.LoadXml(oldClassStructureXML);
            return classStructure;
        }

        /// <summary>
        /// Emits one UPDATE for each change whose old path is set and differs from its new path,
        /// with parameters numbered by paramIndex so that names stay contiguous. Each statement
        /// writes to the staging column while matching on the untouched classification column, so
        /// every row is matched only against its original value. A swap such as A to B and B to A
        /// therefore does not chain. The old path is LIKE-escaped, so it matches the literal text
        /// only.
        /// </summary>
        private static string BuildSqlForUpdate(string itemTableName, IList<ChangeStructure> listOfChanges, ref InnovatorDBCommandParameterCollection pars) {
            pars = new InnovatorDBCommandParameterCollection();
            StringBuilder sql = new StringBuilder();
            int paramIndex = 0;
            foreach (ChangeStructure change in listOfChanges) {
                string oldPath = change.OldPathList;
                string newPath = change.NewPathList;
                if (oldPath != null && Operators.CompareString(oldPath, newPath, false) != 0) {
                    sql.AppendFormat("UPDATE {0} SET [{2}]=@new_cpath{1} WHERE [classification] LIKE @old_cpath{1};", itemTableName, paramIndex, _TempColumnName);
                    string escapedOldPath = DB.EscapeLikeParameter(oldPath);
                    pars.Add(string.Format(CultureInfo.CurrentCulture, "@new_cpath{0}", paramIndex), InnovatorDataType.string_, newPath);
                    pars.Add(string.Format(CultureInfo.CurrentCulture, "@old_cpath{0}", paramIndex), InnovatorDataType.string_, escapedOldPath);
                    paramIndex++;
                }
            }
            return sql.ToString();
        }

        /// <summary>
        /// Returns with an empty list when nothing is stored, which makes both later update steps
        /// do nothing.
        /// </summary>
        private void BuildListOfChanges(string newClassStructure) {
            XmlDocument oldDom = GetClassStructureFromDB();
            if (oldDom == null) {
                return;
            }
            Dictionary<string, string> oldPairs = GetXpathIdPairs(oldDom.DocumentElement, null);
            XmlDocument newDom = GetNotNullClassStructure(newClassStructure);
            Dictionary<string, string> newPairs = GetXpathIdPairs(newDom.DocumentElement, null);
            // Ids present in both trees are recorded when their path changed or when the node
            // gained children. Ids that appear only in the new tree are not recorded.
            foreach (KeyValuePair<string, string> newPair in newPairs) {
                string oldPath = string.Empty;
                if (oldPairs.TryGetValue(newPair.Key, out oldPath)) {
                    string newPath = newPair.Value;
                    ClassStructureChangeType changeType = GetClassStructureChangeType(oldDom, newDom, oldPath, newPath);
                    if (changeType != ClassStructureChangeType.NotChanged) {
                        listOfChanges.Add(new ChangeStructure(oldPath, newPath, changeType));
                    }
                }
            }
            foreach (KeyValuePair<string, string> oldPair in oldPairs) {
                string newPath = string.Empty;
                // When the id is missing, TryGetValue sets newPath to null, so a deleted node's
                // change holds a null new path.
                if (!newPairs.TryGetValue(oldPair.Key, out newPath)) {
                    listOfChanges.Add(new ChangeStructure(oldPair.Value, newPath, ClassStructureChangeType.Deleted));
                }
            }
        }

        /// <summary>
        /// Steps in order: add a nullable staging column, run the batched updates into it, copy
        /// non-null staged values into classification, then drop the column. Rows that no change
        /// matched keep a null staged value and so keep their classification. When there is no SQL,
        /// the method returns before touching the schema.
        /// </summary>
        internal void UpdateInstancesOfItem() {
            string tableName = CCO.DB.InnDatabase.GetTableName(typeinfo.Instance_data);
            InnovatorDBCommandParameterCollection pars = null;
            string sql = BuildSqlForUpdate(tableName, listOfChanges, ref pars);
            if (string.IsNullOrEmpty(sql)) {
                return;
            }
            InnovatorDBColumn tempColumn = new InnovatorDBColumn(_TempColumnName, InnovatorDataType.string_);
            tempColumn.StoredLength = new int?(_TempColumnLength);
            tempColumn.Nullable = true;
            CCO.DB.InnDatabase.AddColumn(typeinfo.Instance_data, tempColumn);
            CCO.DB.InnDatabase.ExecuteSQL(sql, pars);
            string copySql = string.Format(CultureInfo.InvariantCulture, "UPDATE {0} SET [classification] = [{1}] WHERE [{1}] IS NOT NULL", tableName, _TempColumnName);
            CCO.DB.InnDatabase.ExecuteSQL(copySql, null);
            CCO.DB.InnDatabase.DropColumn(typeinfo.Instance_data, _TempColumnName);
        }

        /// <summary>
        /// The incoming class_structure wins. Without it the stored tree is returned, and comparing
        /// the stored tree with itself yields no changes. The result is null when neither tree
        /// exists.
        /// </summary>
        private string GetClassStructureFromItemOrFromDB() {
            string classStructure = XML.GetNodeElement(item, "class_structure");
            if (!string.IsNullOrEmpty(classStructure)) {
                return classStructure;
            }
            XmlDocument dbClassStructure = GetClassStructureFromDB();
            if (dbClassStructure == null || string.IsNullOrEmpty(dbClassStructure.InnerXml)) {
                return null;
            }
            return dbClassStructure.OuterXml;
        }

        /// <summary>
        /// A change applies when the current path has exactly the segments of its old path. So "A"
        /// matches a change from "A" but not one from "A/B". The first
        /// matching change in list order wins. An empty result means no change applies, or the node
        /// was deleted.
        /// </summary>
        private string GetPathForUpdate(string currPath) {
            string[] currParts = currPath.Split("/".ToCharArray());
            foreach (ChangeStructure change in listOfChanges) {
                if (change.OldPathList != null) {
                    string[] oldParts = change.OldPathList.Split("/".ToCharArray());
                    if (currParts.Length == oldParts.Length) {
                        bool matches = true;
                        for (int index = 0; index < currParts.Length; index++) {
                            if (!string.Equals(currParts[index], oldParts[index], StringComparison.Ordinal)) {
                                matches = false;
                                break;
                            }
                        }
                        if (matches) {
                            // A NewParent change keeps the same path, so a match on it returns the
                            // unchanged path. Deleted changes hold a null path and return empty.
                            return change.NewPathList ?? string.Empty;
                        }
                    }
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// NewParent is checked first, so a former leaf that gained children reports NewParent even
        /// when its path also changed. For example, leaf "A" becoming "A" with child "A/B" gives
        /// NewParent for A.
        /// </summary>
        private static ClassStructureChangeType GetClassStructureChangeType(XmlNode oldCSDom, XmlNode newCSDom, string oldPath, string newPath) {
            XmlNode oldNode = GetClassStructureNode(oldPath, oldCSDom);
            XmlNode newNode = GetClassStructureNode(newPath, newCSDom);
            if (newNode.ChildNodes.Count > 0 && oldNode.ChildNodes.Count == 0) {
                return ClassStructureChangeType.NewParent;
            }
            if (!string.Equals(newPath, oldPath)) {
                return ClassStructureChangeType.Modified;
            }
            return ClassStructureChangeType.NotChanged;
        }

        /// <summary>
        /// VB CompareString treats null as empty text, so deleted nodes count as changed. A list
        /// holding only NewParent entries with equal paths returns false.
        /// </summary>
        private bool IsClassStructureChanged() {
            foreach (ChangeStructure change in listOfChanges) {
                if (Operators.CompareString(change.OldPathList, change.NewPathList, false) != 0) {
                    return true;
                }
            }
            return false;
        }

        private static XmlNode GetClassStructureNode(string classPath, XmlNode dom) {
            string[] names = classPath.Split("/".ToCharArray());
            StringBuilder xpath = new StringBuilder("/class");
            foreach (string name in names) {
                string escapedName = XML.EscapeXPathStringCriteria(name);
                xpath.AppendFormat(CultureInfo.InvariantCulture, "/class[@name={0}]", escapedName);
            }
            return dom.SelectSingleNode(xpath.ToString());
        }

        /// <summary>
        /// Does nothing unless some path changed. Otherwise it rewrites the classification value of
        /// each fetched relationship row that a change matches, and merges that row into the
        /// incoming item's Relationships element.
        /// </summary>
        internal void UpdateClassification(string relName, string classificationPropertyName) {
            if (!IsClassStructureChanged()) {
                return;
            }
            XmlDocument relationshipsDom = XML.CreateNewXMLDocument();
            GetItemRelationshipsWithClassification(relationshipsDom, relName, classificationPropertyName);
            XPathNavigator resultNavigator = relationshipsDom.CreateNavigator();
            // Selects the result items under Envelope/Body, matching those two elements with the
            // SOAP envelope namespace or with no namespace.
            XPathNodeIterator resultItems = resultNavigator.Select("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
            XPathNavigator itemNavigator = item.CreateNavigator();
            while (resultItems.MoveNext()) {
                if (string.Equals(resultItems.Current.Name, "Item", StringComparison.Ordinal)) {
                    XPathNavigator classificationNode = resultItems.Current.SelectSingleNode(classificationPropertyName);
                    // An empty result means no rename applies, so that row is left out of the
                    // request.
                    string newPath = GetPathForUpdate(classificationNode.Value);
                    if (!string.IsNullOrEmpty(newPath)) {
                        classificationNode.SetValue(newPath);
                        // The Relationships container is created on demand, the first time a row
                        // needs to be added.
                        XPathNavigator relationships = itemNavigator.SelectSingleNode("Relationships");
                        if (relationships == null) {
                            itemNavigator.AppendChildElement("", "Relationships", "", "");
                            relationships = itemNavigator.SelectSingleNode("Relationships");
                        }
                        string relationshipId = resultItems.Current.GetAttribute("id", "");
                        XPathNavigator existingRelationship = relationships.SelectSingleNode("Item[@id='" + relationshipId + "']");
                        // When MoveToAttribute finds the attribute it moves the navigator onto it,
                        // so MoveToParent returns to the Item. An existing action is kept, and a
                        // missing one becomes "update".
                        if (resultItems.Current.MoveToAttribute("action", "")) {
                            resultItems.Current.MoveToParent();
                        } else {
                            resultItems.Current.CreateAttribute("", "action", "", "update");
                        }
                        // When the request already carries this relationship, its own class_path
                        // is remapped if present. Otherwise the classification element is appended
                        // to it. Either way the relationship gets an action.
                        if (existingRelationship != null) {
                            XPathNavigator classPathNode = existingRelationship.SelectSingleNode("class_path");
                            if (classPathNode != null) {
                                string updatedClassPath = GetPathForUpdate(classPathNode.Value);
                                if (!string.IsNullOrEmpty(updatedClassPath)) {
                                    classPathNode.SetValue(updatedClassPath);
                                }
                            } else {
                                string updatedClassification = GetPathForUpdate(classificationNode.Value);
                                if (!string.IsNullOrEmpty(updatedClassification)) {
                                    classificationNode.SetValue(updatedClassification);
                                }
                                // classificationNode already holds the path written at the earlier
                                // SetValue call.
                                existingRelationship.AppendChild(classificationNode.OuterXml);
                            }
                            if (existingRelationship.MoveToAttribute("action", "")) {
                                existingRelationship.MoveToParent();
                            } else {
                                existingRelationship.CreateAttribute("", "action", "", "update");
                            }
                        } else {
                            // Rows not yet in the request are copied whole, including the
                            // rewritten value and the action attribute.
                            relationships.AppendChild(resultItems.Current.OuterXml);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// One node's old and new slash paths. NewPathList is null for deleted nodes.
        /// </summary>
        private struct ChangeStructure {
            public string OldPathList;
            public string NewPathList;
            public ClassStructureChangeType ChangeType;

            public ChangeStructure(string oldPath, string newPath, ClassStructureChangeType changeType) {
                OldPathList = oldPath;
                NewPathList = newPath;
                ChangeType = changeType;
            }
        }

        private enum ClassStructureChangeType {
            Modified = 0,
            NewParent = 1,
            Deleted = 2,
            NotChanged = 3,
        }
    }

    /// <summary>
    /// Reports true for HideItemTypeInstancesInWhereUsedAndStructure for every instance of this
    /// type. Everything else is inherited from ItemTypeInfo.
    /// </summary>
    [Serializable]
    [SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "LifeCycle")]
    public class ItemTypeFileContainerLocatorInfo : ItemTypeInfo {

        internal ItemTypeFileContainerLocatorInfo(IInnovatorDataSet itemTypeDataSet, IInnovatorDataSet lifeCycleAndCanAddDataSet, IInnovatorDataSet morphaeDataSet)
            : base(itemTypeDataSet, lifeCycleAndCanAddDataSet, morphaeDataSet) {
        }

        internal override bool HideItemTypeInstancesInWhereUsedAndStructure {
            get {
                return true;
            }
        }
    }

    /// <summary>
    /// Snapshot of an item's stored columns, taken before an update. The two-argument indexer
    /// supplies a fallback for columns that have no value. doVersionAspect is not set here and
    /// stays null.
    /// </summary>
    internal class UpdatedItemInfoFromDb {
        internal string id;
        internal string permission_id;
        internal string team_id;
        internal string owned_by_id;
        internal string managed_by_id;
        internal DoVersionAspectInfo doVersionAspect;
        internal string classification;
        internal string old_default_lcm_id;
        internal string locked_by_id;
        internal string current_state;
        internal bool set_is_released;

        internal UpdatedItemInfoFromDb(IInnovatorDataSet rs) {
            id = Conversions.ToString(rs["id"]);
            permission_id = Conversions.ToString(rs["permission_id", ""]);
            team_id = Conversions.ToString(rs["team_id", ""]);
            owned_by_id = Conversions.ToString(rs["owned_by_id", ""]);
            managed_by_id = Conversions.ToString(rs["managed_by_id", ""]);
            current_state = Conversions.ToString(rs["current_state", ""]);
            // True only when the stored text is exactly "1". A missing value falls back to "0" and
            // gives false.
            set_is_released = Operators.CompareString(Conversions.ToString(rs["set_is_released", "0"]), "1", false) == 0;
            locked_by_id = Conversions.ToString(rs["locked_by_id", null]);
            // The stored lcm_id column becomes old_default_lcm_id.
            old_default_lcm_id = Conversions.ToString(rs["lcm_id", null]);
            classification = Conversions.ToString(rs["classification", ""]);
        }

        /// <summary>
        /// Has a protected constructor, so only subclasses can be created.
        /// </summary>
        internal abstract class DoVersionAspectInfo {
            protected DoVersionAspectInfo() {
            }
        }
    }

    /// <summary>
    /// Adds the ItemType columns to the base snapshot. is_relationship and is_versionable are true
    /// only for the text "1". A missing versioning_discipline passes null to
    /// StringToVersioningDisciplineType.
    /// </summary>
    internal class UpdatedItemTypeInfoFromDb : UpdatedItemInfoFromDb {
        internal string name;
        internal string instance_data;
        internal bool is_relationship;
        internal bool is_versionable;
        internal VersioningDisciplineType versioning_discipline;

        internal UpdatedItemTypeInfoFromDb(IInnovatorDataSet dataSet) : base(dataSet) {
            name = Conversions.ToString(dataSet["name"]);
            instance_data = Conversions.ToString(dataSet["instance_data"]);
            is_relationship = Operators.CompareString(Conversions.ToString(dataSet["is_relationship"]), "1", false) == 0;
            is_versionable = Operators.CompareString(Conversions.ToString(dataSet["is_versionable"]), "1", false) == 0;
            versioning_discipline = ItemTypeInfo.StringToVersioningDisciplineType(Conversions.ToString(dataSet["versioning_discipline", null]));
        }
    }
}
