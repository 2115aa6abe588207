/*
 * Builds the table-of-contents tree XML for item types. A SQL query reads TOC access rows joined
 * to item types, category list values and saved searches, filtered either by any identity (root)
 * or by the current user's identities. The ordered rows are walked once, grouping consecutive rows
 * by category value and by item type name. Category paths become nested category nodes, item types
 * become "Tree Node" items, and saved searches become child nodes under their item type. Category
 * nodes are found again through XPath built from their names, so rows of one category share one
 * node. Finally the top level and each category's children are reordered: categories first, then
 * other nodes, each group by label.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Web;
using System.Xml;
using System.Collections;
using Aras.IOM;
using Aras.Server.Security;
using Aras.VisualBasic;
using Aras.VisualBasic.CompilerServices;


namespace Aras.Server.Core
{
    // Class is used to return itemtype tree sorted by categories
    internal class TOCTree
    {
        /// <summary>
        /// These values match the criteria codes passed to FillTreeElementData and AddItemToToc: 1
        /// is a saved search, 2 a TOC category and 3 an item type.
        /// </summary>
        private const int SavedSearch = 1;
        private const int TocCategory = 2;
        private const int ItemType = 3;

        /// <summary>
        /// All members are static, so the class is never instantiated.
        /// </summary>
        private TOCTree() { }

        // Get the Dom that represents an Itemtype tree
        internal static void GetTOCTree(Aras.Server.Core.InnovatorDatabase database, XmlDocument outDom, bool isRoot)
        {
            // SortItemsInDom later looks for the tree at //Result/Item/root, so this Item must sit
            // directly under a Result element for the final sort to find it.
            XmlElement xe = XML.MakeBordersImplementation(outDom, false);
            xe = (XmlElement)xe.AppendChild(outDom.CreateElement("Item"));
            xe.SetAttribute("type", "Tree");

            FillTOCTreeXmlFromInnovatorDataset(database, outDom, xe, isRoot);
        }

        // Return the RecordSet that represents an Itemtype tree on the database level
        private static Aras.Server.Core.IInnovatorDataSet GetDatasetForTOCTree(IInnovatorDatabase conn, bool isRoot)
        {
            string tocAccessTableName = conn.GetTableName("TOC_ACCESS");
            string valueTableName = conn.GetTableName("VALUE");
            string itemTypeTableName = conn.GetTableName("ITEMTYPE");
            string savedSearchTableName = conn.GetTableName("SAVEDSEARCH");
            string listTableName = conn.GetTableName("List");
            // Both label columns are mapped to their multilingual SQL column names. Index 0 is the
            // category label and index 1 is the item type plural label.
            string[] labels = {"val.label", "label_plural"};
            string[] mlLabels = new string[] { "", "" };

            // The saved search label falls back from the localized column to the default one
            // through the database's null-coalescing function.
            string ssLabel = string.Format(CultureInfo.InvariantCulture, "{0}({1}, {2})", conn.sqlNull(),
                                           I18NHelper.GetRealColumnNm("ss.label"), I18NHelper.GetDefaultColumnNm("ss.label"));
            // The "ss." alias is removed because this copy is used inside the derived table that
            // defines ss, where the alias is not yet in scope.
            string ssLabelNoIdent = ssLabel.Replace("ss.", "");

            for (int i = 0; i <= labels.Length - 1; i++)
            {
                mlLabels[i] = I18NHelper.GetMlPropNm4SqlQuery(labels[i], conn);
            }
            
            string catlabel = mlLabels[0];
            string itemlabel = mlLabels[1];            
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            string tocIdList = "";
            string ownerIdList = "";
            
            //If we use owner id then item will be available in the TOC even if we dont pass any identities
            if (isRoot)
            {
                // With isRoot, any access row and any saved search owner qualify, so no identity
                // list or parameter is needed.
                tocIdList = @" (ta.related_id IS NOT NULL) ";
                ownerIdList = @" ([OWNED_BY_ID] IS NOT NULL) ";
            }
            else
            {
                string identities = Aras.Server.Security.Permissions.Current.IdentitiesList;
                // When the identity list has the standard form, tocIdList receives a fragment that
                // refers to @idens_list and the list is bound as a text parameter. Otherwise the
                // identities string itself is placed inside IN (...).
                if (conn.IsIdListStandard(ref identities, "@idens_list", ref tocIdList))
                {
                    parameters.Add("@idens_list", InnovatorDataType.text_, identities);
                }
                else
                {
                    tocIdList = identities;
                }
                // ownerIdList must be built before tocIdList is replaced with its own IN clause,
                // because both start from the same list fragment.
                ownerIdList = @" ([OWNED_BY_ID] IN (" + tocIdList + @")) ";
                tocIdList = @" (ta.related_id IN (" + tocIdList + @")) ";
            }

            // Category rows sort first (mysort 1). Rows without a category label get 2 and sort
            // last. Category label falls back to the raw category value and item label to the type
            // name, truncated to 100 characters. GROUP BY folds duplicate rows, such as one item
            // type reached through several access rows. The ordering by category, item label and
            // saved search label is what lets the fill loop treat consecutive rows as one group.
            string strSQL = @"SELECT ( CASE 
           WHEN [CATEGORY_LABEL] IS NULL THEN 2 
           ELSE 1 
         END ) mysort, 
       [CATEGORY_LABEL], 
       [CATEGORY_VALUE], 
       [IT_KN], 
       [NAME], 
       [IT_ID], 
       [IT_OPEN_ICN], 
       [IT_CLOSE_ICN], 
       [SAVED_SEARCH_LABEL], 
       [SAVED_SEARCH_ID] 
FROM   (SELECT {0}({1}, ta.category)                                      category_label, 
               {0}(val.value, ta.category)                                                      category_value, 
               {6}({0}({8}, {4}.name), 1, 100) it_kn, 
               {4}.name, 
               {4}.id                                                                     it_id, 
               {4}.open_icon                                                              it_open_icn, 
               {4}.close_icon                                                             it_close_icn, 
               {9}                                                     saved_search_label, 
               ss.id                                                                             saved_search_id 
        FROM   {2} ta 
               LEFT OUTER JOIN {3} val 
                 ON val.[VALUE] = ta.[CATEGORY] 
                    AND val.[SOURCE_ID] = (SELECT [ID] 
                                           FROM   " + listTableName + @" 
                                           WHERE  [NAME] = @list_name) 
               INNER JOIN {4} 
                 ON ta.source_id = {4}.id 
               LEFT OUTER JOIN (SELECT * 
                                FROM   {5} 
                                WHERE  [SHOW_ON_TOC] = @show_on_toc 
                                       AND {10} 
                                       AND " + conn.sqlNull() + @"({11}, @new_clause) <> @new_clause) ss 
                 ON {4}.name = ss.itname 
        WHERE  {7}) tmp2 
GROUP  BY [CATEGORY_LABEL], 
          [CATEGORY_VALUE], 
          [IT_KN], 
          [NAME], 
          [IT_ID], 
          [IT_OPEN_ICN], 
          [IT_CLOSE_ICN], 
          [SAVED_SEARCH_ID], 
          [SAVED_SEARCH_LABEL] 
ORDER  BY mysort, 
          [CATEGORY_LABEL], 
          [IT_KN], 
          [SAVED_SEARCH_LABEL] ";

            // The argument order must match placeholders {0} to {11} in the query text; swapping
            // two arguments produces a different query.
            strSQL = string.Format(CultureInfo.InvariantCulture, strSQL, conn.sqlNull(), catlabel, tocAccessTableName, valueTableName, itemTypeTableName,savedSearchTableName, conn.sqlSubstring(), tocIdList, itemlabel, ssLabel, ownerIdList, ssLabelNoIdent);
            parameters.Add("@list_name", InnovatorDataType.string_, "Categories");
            parameters.Add("@show_on_toc", InnovatorDataType.boolean_, "1");
            // Inside the saved search subquery, a null label is mapped to @new_clause, so rows
            // whose label is null or equal to this value fail the inequality and are dropped.
            parameters.Add("@new_clause", InnovatorDataType.string_, "");

            return conn.ExecuteSelectCommand(strSQL, parameters); 
        }

        // Get data from reocrd set and fill the currElement with this data
        private static void FillTreeElementData(XmlDocument outDom, XmlNode currElement, IInnovatorDataSet rs, int criteria, string parentCategoryName)
        {
            // A category node carries no record data, so rs may be null here. The caller adds its
            // name and label itself.
            if (criteria == 2)
            {
                //toc category
                currElement.AppendChild(outDom.CreateElement("itemtype_id")).InnerText = "";
                currElement.AppendChild(outDom.CreateElement("classification")).InnerText = "Tree Node/TocCategory";
                return;
            }

            string openIcn = Conversions.ToString(rs["it_open_icn", ""]);
            string closeIcn = Conversions.ToString(rs["it_close_icn", ""]);

            // An item type without an open icon uses the default image, and a missing close icon
            // then reuses whatever open icon was chosen.
            if (openIcn.Length == 0)
            {
                openIcn = "../images/DefaultItemType.svg";
            }
            if (closeIcn.Length == 0)
            {
                closeIcn = openIcn;
            }

            currElement.AppendChild(outDom.CreateElement("itemtype_id")).InnerText = Conversions.ToString(rs["it_id"]);
            currElement.AppendChild(outDom.CreateElement("open_icon")).InnerText = openIcn;
            currElement.AppendChild(outDom.CreateElement("close_icon")).InnerText = closeIcn;
            // The node name is prefixed with the category value and a slash, for example
            // "Design/Part" for type Part in category Design. With no category, it is just "Part".
            parentCategoryName = (!String.IsNullOrEmpty(parentCategoryName) ? parentCategoryName + "/" : String.Empty);
            currElement.AppendChild(outDom.CreateElement("name")).InnerText = parentCategoryName + Conversions.ToString(rs["name"]);

            // Criteria 3 labels the node with the item type label. Any other value here is treated
            // as a saved search, with its id and its own label.
            if (criteria == 3)
            {
                currElement.AppendChild(outDom.CreateElement("label")).InnerText = Conversions.ToString(rs["it_kn"]);
                currElement.AppendChild(outDom.CreateElement("classification")).InnerText = "Tree Node/ItemTypeInToc";
            }
            else
            {
                currElement.AppendChild(outDom.CreateElement("saved_search_id")).InnerText = Conversions.ToString(rs["saved_search_id"]);
                currElement.AppendChild(outDom.CreateElement("label")).InnerText = Conversions.ToString(rs["saved_search_label", ""]);
                currElement.AppendChild(outDom.CreateElement("classification")).InnerText = "Tree Node/SavedSearchInToc";
            }
        }

        // Create a toc category node and fill it with data. Return the rel. node that can contain the other nodes.
        private static XmlElement AddTocCategoryToTree(XmlDocument outDom, XmlNode rootNode, string currCategoryValue, string currCategoryLabel)
        {
            // This searches for an existing top-level category with the same name anywhere under
            // root. If found, its Relationships is returned, so later rows of that category append
            // to the same node instead of creating a duplicate.
            string[] valueArray = new [] {currCategoryValue};
            string xpath = GetXPath(valueArray, 0) + "/Relationships";
            XmlNode xnode = rootNode.SelectSingleNode(xpath);
            if (xnode != null)
            {
                return (XmlElement)xnode;
            }
            
            XmlElement xe = (XmlElement)rootNode.AppendChild(outDom.CreateElement("Item"));
            xe.SetAttribute("type", "Tree Node");
            // Passing criteria 2 makes FillTreeElementData return before it reads the null record
            // set.
            FillTreeElementData(outDom, xe, null, 2, currCategoryValue);

            xe.AppendChild(outDom.CreateElement("name")).InnerText = currCategoryValue;
            xe.AppendChild(outDom.CreateElement("label")).InnerText = currCategoryLabel;
            xe = (XmlElement)xe.AppendChild(outDom.CreateElement("Relationships"));
            return xe;
        }

        // Create new Item node and fill it for the first SS in list or just as a new itemtype.
        private static XmlElement AddItemToToc(XmlDocument outDom, XmlNode rootNode, IInnovatorDataSet rs, bool singleInToc, int criteria, string parentCategoryName)
        {
            XmlElement xe = (XmlElement)rootNode.AppendChild(outDom.CreateElement("Item"));
            // A node in a category or under an item type is wrapped as Item "Tree Node Child" /
            // related_id / Item "Tree Node". An uncategorized node is appended bare. The inner
            // "Tree Node" is returned either way, so callers climb three ParentNode steps from it
            // to reach the enclosing Relationships.
            if (!singleInToc)
            {
                xe.SetAttribute("type", "Tree Node Child");
                xe = (XmlElement)xe.AppendChild(outDom.CreateElement("related_id"));
                xe = (XmlElement)xe.AppendChild(outDom.CreateElement("Item"));
            }
            xe.SetAttribute("type", "Tree Node");
            FillTreeElementData(outDom, xe, rs, criteria, parentCategoryName);
            return xe;
        }

        // Get the lists Categories with the values and labels to speedup searching details
        private static Hashtable GetCategoriesTable(InnovatorDatabase conn)
        {
            string mlCategoryLabelColumn = I18NHelper.GetMlPropNm4SqlQuery("val.LABEL", conn);
            // The category list is selected by a fixed id, and each value is returned with its
            // localized label.
            IInnovatorDataSet rs = conn.ExecuteSelectCommand(string.Format(CultureInfo.InvariantCulture,
                                                                           "select {0} as label, val.VALUE as value from [LIST] as lst left join [VALUE] val on val.SOURCE_ID = lst.ID where lst.ID = 'EAB29654E2CD4D30B376957788198B40'",
                                                                           mlCategoryLabelColumn));
            Hashtable rstHashtable = new Hashtable();

            string CategoryValue = "";
            while (rs.Eof == false)
            {
                CategoryValue = Conversions.ToString(rs["value", ""]);
                // When a value repeats, the first label read is kept.
                if (rstHashtable.ContainsKey(CategoryValue) == false)
                {
                    rstHashtable.Add(CategoryValue, Conversions.ToString(rs["label", ""]));
                }
                rs.MoveNext();
            }

            // The record set is rewound after the loop.
            rs.MoveFirst();
            return rstHashtable;
        }

        // Fill the TOC xml with data got from recordset
        private static void FillTOCTreeXmlFromInnovatorDataset(Aras.Server.Core.InnovatorDatabase database, XmlDocument outDom, XmlNode mainTree, bool isRoot)
        {
            IInnovatorDataSet recordSet = GetDatasetForTOCTree(database, isRoot);
            // The table maps each category value to its label. GetArrayNode uses it to turn path
            // values into the labels shown on nodes.
            Hashtable rstHashtable = GetCategoriesTable(database);

            XmlElement rootNode = (XmlElement)mainTree.AppendChild(outDom.CreateElement("root"));

            bool gotemptyrst = false;
            // On an empty record set this reads the default value. The loop is skipped, but the
            // sort still runs on the empty root.
            string prevCategoryValue = Conversions.ToString(recordSet["category_value", ""]);
            XmlElement currentElement = null;
            
            while (recordSet.Eof == false)
            {
                string categoryValue = Conversions.ToString(recordSet["category_value", ""]);
                // Rows without a category value are placed straight under root as bare nodes
                // (gotemptyrst), without a category wrapper.
                if (categoryValue.Length == 0)
                {
                    // folder wasn't defined
                    gotemptyrst = true;
                }
                else
                {
                    gotemptyrst = false;
                    string[] tmpArray = GetArrayNode(Conversions.ToString(recordSet["category_value", ""]), rstHashtable, true);
                    // More than one label means the value holds an unescaped "/" path. Every level
                    // is created if missing, and the deepest category is found by its cumulative
                    // path names. For example, "A/B" gives names "A" and "A/B".
                    if (tmpArray.Length > 1)
                    {
                        // Building the subcategory (here we have path)
                        string[] valueArray = GetArrayNode(Conversions.ToString(recordSet["category_value", ""]), rstHashtable, false);
                        CreateTreeByPath(valueArray, outDom, 0, tmpArray);
                        string xpath = GetXPath(valueArray, valueArray.Length - 1);
                        
                        currentElement = (XmlElement)outDom.SelectSingleNode(xpath);
                        // A new Relationships is appended to the deepest category and becomes the
                        // container for this group's item types.
                        currentElement = (XmlElement)currentElement.AppendChild(outDom.CreateElement("Relationships"));
                    }
                    else
                    {
                        // Building the category
                        currentElement = AddTocCategoryToTree(outDom, rootNode, categoryValue, Conversions.ToString(recordSet["category_label", ""]));
                    }
                }

                string savedSearchId = null;
                string itName = "";
                string itNamePrev = null;
                XmlElement parentElement = null;
                do
                {
                    savedSearchId = Conversions.ToString(recordSet["saved_search_id", ""]);
                    // Categorized rows go into the current category's Relationships, and
                    // uncategorized rows go into root.
                    XmlElement xelement = (gotemptyrst == false ? currentElement : rootNode);
                    parentElement = xelement;
                    // The category value becomes the name prefix of the item type node.
                    currentElement = AddItemToToc(outDom, parentElement, recordSet, gotemptyrst, 3, categoryValue);
                    if (savedSearchId.Length != 0)
                    {
                        // A saved search id means this row, and any following rows with the same
                        // type name and category, are saved searches for this item type. They are
                        // nested under a Relationships added to the item type node.
                        currentElement = (XmlElement)currentElement.AppendChild(outDom.CreateElement("Relationships"));
                        itNamePrev = Conversions.ToString(recordSet["name", ""]);
                        do
                        {
                            currentElement = AddItemToToc(outDom, currentElement, recordSet, false, 1, categoryValue);
                            // After each saved search node is added, this climbs from it through
                            // related_id and Tree Node Child back to the item type's
                            // Relationships, so the next saved search is appended beside it.
                            currentElement = (XmlElement)currentElement.ParentNode.ParentNode.ParentNode;
                            itName = itNamePrev;
                            recordSet.MoveNext();

                            if (recordSet.Eof) break;

                            itNamePrev = Conversions.ToString(recordSet["name", ""]);
                        }
                        // The inner loop consumes rows while both type name and category match the
                        // previous row. For example, rows (A, Part, ss1), (A, Part, ss2), (A, Doc)
                        // put ss1 and ss2 under Part and leave Doc for the outer loop.
                        while (Operators.CompareString(itName, itNamePrev, false) == 0
                               && Operators.CompareString(Conversions.ToString(recordSet["category_value", ""]), categoryValue, false) == 0);
                        // This steps from the item type's Relationships back to the item type
                        // node, so the climb below lands on the category's Relationships.
                        currentElement = (XmlElement)currentElement.ParentNode;
                    }
                    else
                    {
                        recordSet.MoveNext();
                    }

                    // Stopping at the end here avoids reading category_value past the last row.
                    if (recordSet.Eof) break;

                    // Three levels up from a wrapped item type node is the category's
                    // Relationships. For an uncategorized row the result is not used, because the
                    // next row picks root from gotemptyrst.
                    currentElement = (XmlElement)currentElement.ParentNode.ParentNode.ParentNode;
                    prevCategoryValue = categoryValue;
                    categoryValue = Conversions.ToString(recordSet["category_value", ""]);
                }
                // The group continues only while the category value is unchanged and not empty.
                // Uncategorized rows therefore leave this loop one at a time and re-enter through
                // the outer loop.
                while (Operators.CompareString(categoryValue, prevCategoryValue, false) == 0
                       & Operators.CompareString(categoryValue, string.Empty, false) != 0);
            }

            SortItemsInDom(outDom);
        }

        private static void SortItemsInDom(XmlNode dom)
        {
            SortedList<string, XmlNode> folders = new SortedList<string, XmlNode>();
            SortedList<string, XmlNode> items = new SortedList<string, XmlNode>();

            // Only Tree Node items directly under root are collected. Categories have their own
            // children sorted recursively before being stored.
            XmlNodeList xnodes = dom.SelectNodes("//Result/Item/root/Item[@type='Tree Node']");
            foreach (XmlNode node in xnodes)
            {
                string key = node.SelectSingleNode("label").InnerText;
                // SortedList needs unique keys, so a repeated label is made unique from the node
                // name.
                if (NodeIsFolder(node))
                {
                    key = ConflictResolve(folders, key, node.SelectSingleNode("name").InnerText);
                    folders.Add(key, SortChildElementsInNode(node));
                }
                else
                {
                    key = ConflictResolve(items, key, node.SelectSingleNode("name").InnerText);
                    items.Add(key, node);
                }
            }

            // update saved search order
            XmlNode rootItemNode = dom.SelectSingleNode("//Result/Item/root");
            // Clearing root and re-appending the stored nodes puts all categories first, then the
            // other nodes, each group in key order.
            rootItemNode.RemoveAll();

            foreach (XmlNode ssNode in folders.Values)
            {
                rootItemNode.AppendChild(ssNode);
            }

            foreach (XmlNode ssNode in items.Values)
            {
                rootItemNode.AppendChild(ssNode);
            }
        }

        private static XmlNode SortChildElementsInNode(XmlNode parentNode)
        {
            // A node with no wrapped children is returned unchanged, which also ends the recursion
            // at leaf categories.
            XmlNodeList children = parentNode.SelectNodes("Relationships/Item[@type='Tree Node Child']");
            if (children.Count == 0)
            {
                return parentNode;
            }
            
            SortedList<string, XmlNode> folders = new SortedList<string, XmlNode>();
            SortedList<string, XmlNode> items = new SortedList<string, XmlNode>();

            foreach (XmlNode childNode in children)
            {
                // The label and classification are read from the Tree Node inside each wrapper,
                // but the wrapper is what gets moved, so the child keeps its related_id structure.
                XmlNode tocNode = childNode.SelectSingleNode("related_id/Item[@type='Tree Node']");
                string key = tocNode.SelectSingleNode("label").InnerText;

                if (NodeIsFolder(tocNode))
                {
                    tocNode = SortChildElementsInNode(tocNode);
                    key = ConflictResolve(folders, key, tocNode.SelectSingleNode("name").InnerText);

                    folders.Add(key, childNode);
                }
                else
                {
                    key = ConflictResolve(items, key, tocNode.SelectSingleNode("name").InnerText);
                    items.Add(key, childNode);
                }
            }

            // update loaded items order
            XmlNode relationship = parentNode.SelectSingleNode("Relationships");
            // The children were gathered from every Relationships of this node, and AppendChild
            // moves each one. The sorted list therefore ends up in the first Relationships.
            relationship.RemoveAll();

            foreach (XmlNode ssNode in folders.Values)
            {
                relationship.AppendChild(ssNode);
            }

            foreach (XmlNode ssNode in items.Values)
            {
                relationship.AppendChild(ssNode);
            }

            return parentNode;
        }
        
        /// <summary>
        /// The label is used as the key when it is free. Otherwise the label plus the node name is
        /// used, and if that is also taken, the lowest number from 0 upward is appended. For
        /// example, a third "Parts" node named "Part" gets "PartsPart0".
        /// </summary>
        private static string ConflictResolve(SortedList<string, XmlNode> list, string key, string name)
        {
            string sortKey = key;
            int index = 0;
            if (list.ContainsKey(key))
            {
                sortKey = sortKey + name;
                if (list.ContainsKey(sortKey))
                {
                    while (list.ContainsKey(sortKey + index.ToString(CultureInfo.InvariantCulture)))
                    {
                        index = index + 1;
                    }
                    sortKey = sortKey + index.ToString(CultureInfo.InvariantCulture);
                }
            }
            return sortKey;
        }

        /// <summary>
        /// A node counts as a folder only when its classification text is exactly the TOC category
        /// value.
        /// </summary>
        private static bool NodeIsFolder(XmlNode node)
        {
            if (String.Equals(node.SelectSingleNode("classification/text()").Value, "Tree Node/TocCategory"))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Splits a category value on "/" while treating a segment that ends with a backslash as
        /// escaping the following slash. With returnLabel, it returns one label per level. Without
        /// it, it returns cumulative path names, for example "A/B/C" gives "A", "A/B" and "A/B/C".
        /// </summary>
        private static string[] GetArrayNode(string categoryValue, Hashtable list, bool returnLabel)
        {
            // Split path to hierarchy into array that contains source values for categories
            string[] src = categoryValue.Split("/".ToCharArray());
            int intIndex = -1;

            // A single segment returns its label when the table has it, or else its unescaped
            // value.
            if (src.Length == 1)
            {
                // this value contains only one category ID 
                if (list.ContainsKey(categoryValue))
                {
                    return new[] { Conversions.ToString(list[categoryValue]) };
                }
                return new[] { TreatEscapedChars(categoryValue) };
            }
            
            // this value contains hierarchy of categories splitted by "/" symbol  
            List<string> newSrc = new List<string>();

            for (int i = 0; i <= src.Length - 1; i++)
            {
                if (newSrc.Count == 0)
                {
                    newSrc.Add(TreatEscapedChars(src[i]));
                }
                else if (src[i - 1].EndsWith(@"\", StringComparison.CurrentCulture))
                {
                    // The previous raw segment ended with a backslash, so this segment is joined
                    // back onto the last entry with a literal slash. For example, "A\" and "B"
                    // become "A/B".
                    newSrc[newSrc.Count - 1] = newSrc.Last() + "/" + TreatEscapedChars(src[i]);
                }
                else
                {
                    // intIndex tracks the raw index of the last segment that started a new level.
                    // It stays -1 when every slash was escaped.
                    intIndex = i;
                    newSrc.Add(TreatEscapedChars(src[i]));
                }
            }

            // Now convert src IDs in labels
            if (returnLabel == true)
            {
                string[] newSrcToArray = newSrc.ToArray();

                // Labels replace values only when the full value is in the table. The last entry
                // gets that label, and the leading entries are overwritten with labels found
                // recursively for the raw prefix before intIndex. Otherwise the unescaped values
                // are returned as they are.
                if (intIndex != -1)
                {
                    string tmp = "";
                    for (int t = 0; t <= intIndex - 1; t++)
                    {
                        if (t == 0)
                        {
                            tmp = tmp + src[t];
                        }
                        else
                        {
                            tmp = tmp + "/" + src[t];
                        }
                    }
                    if (list.ContainsKey(categoryValue))
                    {
                        newSrcToArray[newSrc.Count - 1] = Conversions.ToString(list[categoryValue]);
                        GetArrayNode(tmp, list, true).CopyTo(newSrcToArray, 0);
                    }
                }

                return newSrcToArray;
            }
            else
            {
                string[] tmpArr = newSrc.ToArray();
                int m = tmpArr.Count() - 1;

                string[] src_final = new string[m + 1];
                // Entry k joins the first k+1 unescaped segments, so each entry is the full name
                // of the category at that depth.
                for (int k = 0; k <= m; k++)
                {
                    string[] src_i = new string[k + 1];
                    for (int j = 0; j <= k; j++)
                    {
                        src_i[j] = tmpArr[j];
                    }
                    string resValue = String.Join("/", src_i);
                    src_final[k] = resValue;
                }

                return src_final;
            }
        }

        /// <summary>
        /// A run of n backslashes becomes floor(n/2) backslashes, so a single backslash is dropped.
        /// For example, three backslashes become one.
        /// </summary>
        private static string TreatEscapedChars(string value)
        {
            //Escape literal \ char
            string newValue = "";
            for (int i = 0; i <= value.Length - 1; i++)
            {
                if (value[i] != '\\')
                {
                    newValue = newValue + Conversions.ToString(value[i]);
                }
                else
                {
                    int cnt = CountEscapeCharsInRow(value, i);
                    // The index skips to the last backslash of the run; the loop increment then
                    // moves past it.
                    i = i + (cnt - 1);
                    if (cnt > 1)
                    {
                        for (int j = 0; j <= Conversions.ToInteger(Math.Floor(cnt / 2d)) - 1; j++)
                        {
                            newValue = newValue + @"\";
                        }
                    }
                }
            }

            return newValue;
        }

        /// <summary>
        /// Counts consecutive backslashes starting at startIndex and stops at the first other
        /// character or at the end of the string.
        /// </summary>
        private static int CountEscapeCharsInRow(string value, int startIndex)
        {
            int cnt = 0;
            for (int i = startIndex; i <= value.Length - 1; i++)
            {
                if (value[i] != '\\')
                {
                    break;
                }
                cnt = cnt + 1;
            }

            return cnt;
        }

        /// <summary>
        /// Recursively ensures that one category node exists for each level of the path, from level
        /// 0 to the last. A missing level is created under the node found for the level above, with
        /// its label taken from categoryLabel at the same index.
        /// </summary>
        private static void CreateTreeByPath(IList<string> subArrayValue, XmlDocument outDom, int level, IList<string> categoryLabel)
        {
            string xpath = GetXPath(subArrayValue, level);
            
            XmlElement currentNode = (XmlElement)outDom.SelectSingleNode(xpath);

            if(currentNode == null)
            {
                // Get last created element for this itemtype
                xpath = GetXPath(subArrayValue, level - 1);
                // At level 0, GetXPath with -1 returns just "//root", so a missing top category is
                // created directly under root.
                currentNode = (XmlElement)outDom.SelectSingleNode(xpath);
                currentNode = AddTocSubcategoryToTree(outDom, currentNode, subArrayValue[level], level, categoryLabel[level]);
            }

            if (level < subArrayValue.Count - 1)
            {
                CreateTreeByPath(subArrayValue, outDom, level + 1, categoryLabel);
            }
        }

        private static XmlElement AddTocSubcategoryToTree(XmlDocument outDom, XmlElement rootNode, string currCategoryValue, int level, string currCategoryLabel)
        {
            XmlElement xelement = rootNode;
            // A level-0 category is added bare under root. Deeper levels are wrapped in a new
            // Relationships and Tree Node Child / related_id, matching the shape GetXPath walks.
            if(level != 0)
            {
                xelement = (XmlElement)rootNode.AppendChild(outDom.CreateElement("Relationships"));
                xelement = (XmlElement)xelement.AppendChild(outDom.CreateElement("Item"));
                xelement.SetAttribute("type", "Tree Node Child");
                xelement = (XmlElement)xelement.AppendChild(outDom.CreateElement("related_id"));
            }
            
            xelement = (XmlElement)xelement.AppendChild(outDom.CreateElement("Item"));
            xelement.SetAttribute("type", "Tree Node");
            xelement.AppendChild(outDom.CreateElement("itemtype_id")).InnerText = "";
            xelement.AppendChild(outDom.CreateElement("name")).InnerText = currCategoryValue;
            xelement.AppendChild(outDom.CreateElement("label")).InnerText = currCategoryLabel;
            xelement.AppendChild(outDom.CreateElement("classification")).InnerText = "Tree Node/TocCategory";
            // The parent is returned, not the new node.
            return rootNode;
        }

        // Generate XPath to quickly find nodes of TocItems
        // paths - list of parent categories (from the top category to current)
        // index - depth-value of current level
        private static string GetXPath(IList<string> paths, int index)
        {
            // For paths A and A/B at index 1, this yields
            // //root/Item[name='A']/Relationships/Item/related_id/Item[name='A/B'] followed by the
            // category filter. Each level is matched by its cumulative name.
            string xpath = "//root";
            for (int i = 0; i <= index; i++)
            {
                if (i != 0)
                {
                    xpath = xpath + "/Relationships/Item/related_id";
                }
                // The value is written as an XPath string literal that may hold quote characters.
                xpath = xpath + "/Item[name=" + ToXPathLiteral(paths[i]) + "]";
            }
            // The classification filter applies only to the last step. At index -1 the plain
            // "//root" is returned.
            if (index >= 0)
            {
                xpath = xpath + "[classification='Tree Node/TocCategory']";
            }
            return xpath;
        }

        private static string ToXPathLiteral(string value)
        {
            // XPath 1.0 string literals have no escape character, so the delimiter is chosen from
            // the quote kinds that do not occur in the value.
            if (value.IndexOf('\'') < 0)
            {
                return "'" + value + "'";
            }
            if (value.IndexOf('"') < 0)
            {
                return "\"" + value + "\"";
            }
            // When both quote kinds occur, each apostrophe is split out as a double-quoted piece.
            // For example, a'b"c becomes concat('a',"'",'b"c').
            return "concat('" + value.Replace("'", "',\"'\",'") + "')";
        }
    }
}
