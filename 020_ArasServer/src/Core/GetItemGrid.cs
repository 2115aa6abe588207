/*
 * Builds the server-side data behind relationship grids, relationship tabs, parameter grids and
 * configurable grids. Each entry point reads its request from inDom (a `<table>` node or a request
 * Item) and gathers metadata from the cache and direct SQL queries. Some also run nested get
 * requests through GetItemInternal. Results go into the caller's outDom as XML layouts, HTML
 * fragments in CDATA sections, or an XSLT stylesheet. PopulateRelationshipsTables calls
 * PopulateRelationshipsTable once per relationship type. GetConfigurableGridMetadata uses
 * AppendListValues for list columns. The methods share no fields; each works only through the call
 * context given to the constructor.
 */
using System;
using System.Xml;
using System.Text;
using System.IO;
using System.Xml.Xsl;
using System.Globalization;
using System.Diagnostics.CodeAnalysis;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;

using Microsoft.VisualBasic;

using Aras.IOM;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    /// <summary>
    /// Every method writes into an outDom supplied by the caller instead of returning a value.
    /// Several of them report bad input by putting a fault into outDom with XML.SetErrorMessage and
    /// returning early.
    /// </summary>
    public class GetItemGrid : CCProxy
    {
        /// <summary>
        /// Holds no state of its own; the call context is only forwarded to the base class.
        /// </summary>
        internal GetItemGrid(CallContext callContext) : base(callContext)
        {
        }

        /// <summary>
        /// Reads itemID, type and relTypeID plus optional select, hidden and paging settings from
        /// the first `&lt;table&gt;` element. It builds one AML get for the relationships of that
        /// type whose source is the given item, then fetches all their related items in a second
        /// get. Each related item is grafted into its relationship's related_id element. The output
        /// is the relationship response, not a grid layout.
        /// </summary>
        [SuppressMessage("Microsoft.Maintainability", "CA1505:AvoidUnmaintainableCode")]
        internal void PopulateRelationshipsGrid(XmlDocument inDom, XmlDocument outDom)
        {
            XmlElement elem = null;
            XmlElement tableNd = (XmlElement)inDom.SelectSingleNode("//table");
            string itemID = null;
            elem = (XmlElement)tableNd.SelectSingleNode("itemID");
            // A missing child element becomes an empty string rather than null, so the single
            // emptiness check below covers both absent and blank parameters.
            if (elem == null)
            {
                itemID = "";
            }
            else
            {
                itemID = elem.InnerText;
            }
            string type = null;
            elem = (XmlElement)tableNd.SelectSingleNode("type");
            if (elem == null)
            {
                type = "";
            }
            else
            {
                type = elem.InnerText;
            }
            string relTypeId = null;
            elem = (XmlElement)tableNd.SelectSingleNode("relTypeID");
            if (elem == null)
            {
                relTypeId = "";
            }
            else
            {
                relTypeId = elem.InnerText;
            }
            // Stays null when the element is absent, and null selects the branch that lists every
            // visible property. A present but empty element still splits into one empty entry, so
            // the explicit-list branch is taken.
            string[] selectOnlyThisRelatedProps = null;
            elem = (XmlElement)tableNd.SelectSingleNode("selectOnlyThisRelatedProps");
            if (elem != null)
            {
                selectOnlyThisRelatedProps = elem.InnerText.Split(';');
            }
            string[] selectOnlyThisRelshipProps = null;
            elem = (XmlElement)tableNd.SelectSingleNode("selectOnlyThisRelshipProps");
            if (elem != null)
            {
                selectOnlyThisRelshipProps = elem.InnerText.Split(';');
            }
            // Defaults to an array holding one empty string instead of null, so Array.IndexOf
            // below always has an array to search.
            string[] hiddenRelatedProps = new string[] { "" };
            elem = (XmlElement)tableNd.SelectSingleNode("hiddenRelatedProps");
            if (elem != null)
            {
                hiddenRelatedProps = elem.InnerText.Split(';');
            }
            string[] hiddenRelshipProps = new string[] { "" };
            elem = (XmlElement)tableNd.SelectSingleNode("hiddenRelshipProps");
            if (elem != null)
            {
                hiddenRelshipProps = elem.InnerText.Split(';');
            }
            // All three identifiers are required; with any of them blank, outDom receives only the
            // looked-up error text and nothing is queried.
            if (type == "" || itemID == "" || relTypeId == "")
            {
                string errorDetail = CCO.ErrorLookup.Lookup("PopulateRelationshipsGrid_WrongParameters");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorDetail);
                return;
            }

            // relTypeId is the id of the relationship type record. The relTypeID read from it on
            // the next line is the item type id of the relationship items, which is what
            // GetItemTypeFromCache(CriteriaType.Id, ...) expects further down.
            RelationshipTypeInfo relType = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Id, relTypeId);

            string relTypeID = relType.Relationship_id;
            string relTypeName = relType.Name;
            // The physical table name of the relationship items, used later as the
            // relationship_type attribute of the related-item request.
            string relTypeTableName = InnDatabase.GetTableName(relType.Instance_data);
            string relatedTypeId = relType.Related_id;
            string relatedTypeName = relType.Related_itemtype_name;

            // -1 marks a setting that was not sent and is written into the request as the literal
            // "-1". A number too large for Int32 is clamped to 2147483647, so "99999999999"
            // becomes 2147483647. Only OverflowException is caught; any other conversion error
            // leaves the method.
            long page_size = -1;
            long page_num = -1;
            elem = (XmlElement)tableNd.SelectSingleNode("pagesize");
            if (elem != null)
            {
                try
                {
                    page_size = (Int32)(Conversions.ToInteger(elem.InnerText));
                }
                catch (OverflowException)
                {
                    page_size = 2147483647;
                }
            }
            elem = (XmlElement)tableNd.SelectSingleNode("page");
            if (elem != null)
            {
                try
                {
                    page_num = (Int32)(Conversions.ToInteger(elem.InnerText));
                }
                catch (OverflowException)
                {
                    page_num = 2147483647;
                }
            }

            string propName = null;
            // These four columns are always selected, because related_id is needed to graft
            // related items in and locked_by_id and source_id travel with every row. Every
            // appended name carries a trailing comma that is stripped once the list is complete.
            string select = "id, locked_by_id, related_id, source_id,";

            // The select list is only extended and trimmed when the relationship item type id is
            // known.
            if (!string.IsNullOrEmpty(relTypeID))
            {
                // An explicit list wins and is not filtered by the hidden list. For example,
                // "name;state" gives "id, locked_by_id, related_id, source_id,name,state" after
                // trimming.
                if (selectOnlyThisRelshipProps != null && selectOnlyThisRelshipProps.Length > 0)
                    foreach (string propNameWasOnlyDeclared_EndlineVariable in selectOnlyThisRelshipProps)
                    {
                        propName = propNameWasOnlyDeclared_EndlineVariable;
                        select = select + propName;
                        select = select + ",";
                    }
                else
                {
                    PropertyInfo prop = null;
                    ItemTypeInfo relshipTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relTypeID);
                    PropertiesList props = relshipTypeInfo.GetProperties(CCO.Cache);

                    // Without an explicit list, every property of the relationship item type is
                    // selected unless it is flagged Is_hidden2 or named in hiddenRelshipProps.
                    for (int i = 0; i <= props.Count - 1; i++)
                    {
                        prop = props[i];
                        propName = prop.Name;
                        if (!prop.Is_hidden2 && Array.IndexOf(hiddenRelshipProps, propName) == -1)
                        {
                            select = select + propName;
                            select = select + ",";
                        }
                    }
                }

                // Drops the single trailing comma left by the loops above.
                select = select.Substring(0, select.Length - 1);
            }

            XmlDocument inRequestDom = CreateXMLDocument();
            XmlDocument tmpDataDom = CreateXMLDocument();
            XmlDocument tmpRelatedDom = CreateXMLDocument();

            // related_expand='0' keeps related_id as a bare id in the response; the nested
            // source_id Item restricts rows to the one parent item. type, itemID and select are
            // attribute-escaped before being placed in the markup.
            inRequestDom.LoadXml("<Item type='" + relTypeName + "' action='get' related_expand='0' pagesize='" + Conversions.ToString(page_size) + "' page='" + Conversions.ToString(page_num) + "' select='" + CCO.XML.EscapeXmlAttribute(select) + "'>" +
                "  <source_id>" +
                "    <Item type='" + CCO.XML.EscapeXmlAttribute(type) + "' id='" + CCO.XML.EscapeXmlAttribute(itemID) + "' action='get' select='id' />" +
                "  </source_id>" +
            	"</Item>");

            // Seeded with a placeholder root; GetItemInternal writes the response into this
            // document.
            tmpDataDom.LoadXml("<Empty />");

            XmlElement targetTypeRoot = (XmlElement)inRequestDom.SelectSingleNode("/Item");
            XmlElement elemRelated = null;
            XmlElement nodeRelated = null;
            // The related_id/Item criteria holder is only created when the relationship type has a
            // related item type, and it stays empty unless an R criterion fills it.
            if (!String.IsNullOrEmpty(relatedTypeId))
            {
                nodeRelated = (XmlElement)targetTypeRoot.AppendChild(inRequestDom.CreateElement("related_id"));
                elemRelated = (XmlElement)nodeRelated.AppendChild(inRequestDom.CreateElement("Item"));
            }
            
            // Each criteria child names a property plus a two-character suffix whose last
            // character picks the target. A name like "state_D" sets "state" on the relationship
            // itself; "name_R" sets "name" on the related_id/Item criteria.
            XmlNodeList criteriaNodes = tableNd.SelectNodes("criteria/*");
            XmlElement criteriaNode = null;
            bool isItmOnly = true;
            foreach (XmlElement criteriaNode_loopVariable in criteriaNodes)
            {
                criteriaNode = criteriaNode_loopVariable;
                propName = criteriaNode.LocalName;
                // Strings.Right keeps the last character as the D/R selector, and Strings.Left
                // drops the last two characters to leave the bare property name.
                string reItemId = Strings.Right(propName, 1);
                propName = Strings.Left(propName, Strings.Len(propName) - 2);
                if (string.Compare(reItemId, "D", false, CultureInfo.InvariantCulture) == 0)
                    nodeRelated = targetTypeRoot;
                else if (string.Compare(reItemId, "R", false, CultureInfo.InvariantCulture) == 0)
                {
                    nodeRelated = elemRelated;
                    isItmOnly = false;
                }
                // SetItemProperty creates the property element on the chosen target, so the
                // condition attribute below can be found by name right after it.
                XML.SetItemProperty(nodeRelated, propName, criteriaNode.InnerText);

                // An optional condition attribute is copied onto the new property element, so the
                // get uses that comparison instead of the default one for this criterion.
                string condition = criteriaNode.GetAttribute("condition");
                if(!string.IsNullOrEmpty(condition))
                {
                    ((XmlElement)nodeRelated.SelectSingleNode(propName)).SetAttribute("condition", condition);
                }
            }
            // If no criterion targeted the related item, the empty related_id element is removed.
            // The request then carries no related-item criterion at all.
            if (isItmOnly && elemRelated != null)
                targetTypeRoot.RemoveChild(elemRelated.ParentNode);

            // A fault reported by HasNonZeroFault makes the whole fault response the output, and
            // no related items are fetched.
            GetItemInternal(inRequestDom, tmpDataDom);
            if (XML.HasNonZeroFault(tmpDataDom))
            {
                XML.CopyXmlDocument(outDom, tmpDataDom);
                return;
            }
            XmlElement nodeRelationship = null;
            // Matches the relationship Items under Envelope/Body/Result whether or not the
            // Envelope and Body elements are in the SOAP namespace. Only rows of the requested
            // relationship type are taken.
            var relationships = tmpDataDom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='" + relTypeName + "']");
           
            // Expand all related Items
            if (!string.IsNullOrEmpty(relatedTypeId) && relationships.Count > 0)
            {
                // Related items are fetched with their own select list. It starts with the same
                // fixed columns and follows the same explicit-list-or-visible-properties rule as
                // the relationship select.
                select = "id,related_id,locked_by_id,source_id,";

                if (selectOnlyThisRelatedProps != null && selectOnlyThisRelatedProps.Length > 0)
                    foreach (string propNameWasOnlyDeclared_EndlineVariable in selectOnlyThisRelatedProps)
                    {
                        propName = propNameWasOnlyDeclared_EndlineVariable;
                        select = select + propName;
                        select = select + ",";
                    }
                else
                {
                    PropertyInfo prop = null;
                    // Here the property list comes from the related item type, and
                    // hiddenRelatedProps rather than hiddenRelshipProps filters it.
                    ItemTypeInfo relatedTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relatedTypeId);
                    PropertiesList propsOfRelatedItem = relatedTypeInfo.GetProperties(CCO.Cache);

                    for (int i = 0; i <= propsOfRelatedItem.Count - 1; i++)
                    {
                        prop = propsOfRelatedItem[i];
                        propName = prop.Name;
                        if (!prop.Is_hidden2 && Array.IndexOf(hiddenRelatedProps, propName) == -1)
                        {
                            select = select + propName;
                            select = select + ",";
                        }
                    }
                }
                select = select.Substring(0, select.Length - 1);

                // One request fetches every related item of the parent through this relationship
                // table, instead of one request per row. source_id carries the parent item id and
                // relationship_type carries the table name read earlier.
                inRequestDom.LoadXml(
                    "<Item type='" + relatedTypeName + "' action='get' source_id='" + CCO.XML.EscapeXmlAttribute(itemID) + "' relationship_type='" + relTypeTableName + "' select='" + CCO.XML.EscapeXmlAttribute(select) + "'  />");

                if (!String.IsNullOrEmpty(select))
                {
                    inRequestDom.DocumentElement.SetAttribute("select", select);
                }
                tmpRelatedDom.LoadXml("<Empty />");
                // No fault check follows this call. A row whose related item is not in
                // tmpRelatedDom simply keeps its plain related_id value.
                GetItemInternal(inRequestDom, tmpRelatedDom);
                // Matches each relationship row to its related item by type and id in the bulk
                // result.
                foreach (XmlElement nodeRelationship_loopVariable in relationships)
                {
                    nodeRelationship = nodeRelationship_loopVariable;
                    string relatedItemId = XML.GetNodeElement(nodeRelationship, "related_id");
                    if (!String.IsNullOrEmpty(relatedItemId))
                    {
                        elem = (XmlElement)nodeRelationship.SelectSingleNode("related_id");
                        if (elem != null)
                        {
                            // The lookup is by both type and id, so an item of another type with
                            // the same id is not picked up.
                            XmlElement foundRelated = (XmlElement)tmpRelatedDom.SelectSingleNode("//Result/Item[@type='" + relatedTypeName + "' and @id='" + relatedItemId + "']");
                            if (foundRelated != null)
                            {
                                // The id text is cleared first so that related_id ends up holding
                                // only the imported Item, which carries the id itself.
                                XML.SetItemProperty(nodeRelationship, "related_id", "");
                                elem.AppendChild(elem.OwnerDocument.ImportNode(foundRelated, true));
                            }
                        }
                    }
                }
            }

            // The output is the relationship response, now with related items nested, reparsed
            // into outDom from its serialized form.
            outDom.LoadXml(tmpDataDom.OuterXml);
        }

        /// <summary>
        /// Renders one HTML table per relationship type of the item type named in
        /// `&lt;table&gt;/&lt;type&gt;`. For each type it clones the request, adds that type's
        /// relTypeID and calls PopulateRelationshipsTable. The resulting HTML text is collected as
        /// CDATA sections under a `&lt;tables&gt;` element in outDom.
        /// </summary>
        public void PopulateRelationshipsTables(XmlDocument inDom, XmlDocument outDom)
        {
            if (inDom == null)
                throw new ArgumentNullException("inDom");
            if (outDom == null)
                throw new ArgumentNullException("outDom");
            // outputRootElem ends up as the `<tables>` element inside the wrapper that
            // MakeBordersInternal places in outDom; every rendered table is appended there.
            XmlElement outputRootElem = MakeBordersInternal(outDom);
            outputRootElem = (XmlElement)outputRootElem.AppendChild(outDom.CreateElement("tables"));
            XmlDocument inRequestDom = CreateXMLDocument();
            XmlDocument tmpDataDom = CreateXMLDocument();
            // The serialized request is kept so that each pass can reparse a fresh copy. Without
            // this, relTypeID elements from earlier passes would pile up and the first one would
            // be read every time.
            string dataString = inDom.OuterXml;
            XmlNode rootTblNd = inDom.SelectSingleNode("//table");
            XmlNode tmpRootNd = MakeBordersInternal(tmpDataDom);
            tmpRootNd = tmpRootNd.AppendChild(tmpDataDom.CreateElement("tables"));
            string curTypeNm = rootTblNd.SelectSingleNode("type").InnerText;
            ItemTypeInfo curTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, curTypeNm);
            // A null list leaves `<tables>` empty without an error.
            RelTypesList relList = CCO.Cache.GetRelTypesListFromCache(curTypeInfo.Id, false);
            if (relList != null)
            {
                RelationshipTypeInfo relType;
                XmlNode newRelTypeNd;
                XmlNode resultNd;
                for (int loopVariable = 0; loopVariable <= relList.Count - 1; loopVariable++)
                {
                    relType = relList[loopVariable];
                    // Reloading inRequestDom drops the previous pass's relTypeID before the
                    // current one is appended.
                    inRequestDom.LoadXml(dataString);
                    rootTblNd = inRequestDom.SelectSingleNode("//table");
                    newRelTypeNd = rootTblNd.AppendChild(inRequestDom.CreateElement("relTypeID"));
                    newRelTypeNd.InnerText = relType.Id;
                    PopulateRelationshipsTable(inRequestDom, tmpDataDom);
                    // The first fault of any kind stops the loop; outDom is replaced by that
                    // fault, so tables already collected are discarded.
                    if (XML.HasAnyFault(tmpDataDom))
                    {
                        XML.CopyXmlDocument(outDom, tmpDataDom);
                        return;
                    }
                    // The InnerText of Result joins the values of all CDATA sections that
                    // PopulateRelationshipsTable appended, giving the complete HTML of one table.
                    resultNd = tmpDataDom.SelectSingleNode("//Result");
                    outputRootElem.AppendChild(outDom.CreateCDataSection(resultNd.InnerText));
                }
            }
        }

        /// <summary>
        /// Writes one HTML table as a series of CDATA sections under the output root: a header row,
        /// one row per relationship, then the closing tags. Columns come from one SQL query over
        /// the properties of the relationship item type and, when present, the related item type.
        /// Cell values come from an AML get of the relationships with their related items grafted
        /// in.
        /// </summary>
        private void PopulateRelationshipsTable(XmlNode inDom, XmlDocument outDom)
        {
            XmlNode tableNd = inDom.SelectSingleNode("//table");
            string itemID = XML.GetNodeElement(tableNd, "itemID");
            string type = XML.GetNodeElement(tableNd, "type");
            string relTypeId = XML.GetNodeElement(tableNd, "relTypeID");
            string errorDetail = null;
            // Same required-parameter rule as PopulateRelationshipsGrid, but reported under its
            // own error key.
            if (string.IsNullOrEmpty(type) || string.IsNullOrEmpty(itemID) || string.IsNullOrEmpty(relTypeId))
            {
                errorDetail = CCO.ErrorLookup.Lookup("PopulateRelationshipsTables_WrongParameters");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorDetail);
                return;
            }

            RelationshipTypeInfo relType = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Id, relTypeId);
            string relTypeID = relType.Relationship_id;
            string relTypeName = relType.Name;
            string relTypeTableName = InnDatabase.GetTableName(relType.Instance_data);
            string relatedTypeId = relType.Related_id;
            string relatedTypeName = relType.Related_itemtype_name;
            // A relationship type with no grid view set is treated as "left".
            string relGridlView = relType.Grid_view;
            // isRelated decides whether a lock-icon column is added and whether related-item
            // properties join the column query.
            bool isRelated = relatedTypeId.Length > 0;
            if (string.IsNullOrEmpty(relGridlView))
                relGridlView = "left";

            // root receives every CDATA piece of the table in order; PopulateRelationshipsTables
            // later reads them back as one concatenated text.
            XmlNode root = XML.MakeBordersImplementation(outDom);

            root.AppendChild(outDom.CreateCDataSection("<table border='1' cellspacing='0' fwidth='800px'>"));

            // The alternation tries "\r\n" and "\n\r" before the single characters, so a CRLF pair
            // is turned into one literal backslash-n rather than two.
            Regex crLfReg = new Regex("\r\n|\n\r|\n|\r", RegexOptions.IgnoreCase | RegexOptions.ECMAScript);

            string PRIORITY = null;
            // Sets the sort priority of relationship columns; related-item columns always get 2,
            // and the query orders by priority first. With "left", related columns (2) come before
            // relationship columns (3). With "intermix", both share 2 and interleave by sort
            // order; with any other value, relationship columns (1) come first.
            switch (relGridlView)
            {
                case "intermix":
                    PRIORITY  = "2";
                    break;
                case "left":
                    PRIORITY  = "3";
                    break;
                default:
                    PRIORITY = "1";
                    break;
            }

            int p = 0;
            InnovatorDatabase conn = InnDatabase;
            InnovatorDataSet rs = null;
            string query = null;
            StringBuilder mergedValues = new StringBuilder();
            // Label falls back from the localized label column to the default label column to the
            // name. A missing sort_order becomes 1000000, so unsorted properties go last. A
            // missing width becomes 120, and hidden properties are filtered out by treating a null
            // is_hidden2 as '0'.
            query = " SELECT * FROM (" +
                "   SELECT name, id, " +
                                InnDatabase.sqlNull() + "(" + string.Format(CultureInfo.InvariantCulture, "IsNull({0}, {1})", I18NHelper.GetRealColumnNm("label"), I18NHelper.GetDefaultColumnNm("label")) + ",name) label," +
                "     '0' is_related, " +
                            InnDatabase.sqlNull() +"(column_width,'120') column_width, " +
                "     " +InnDatabase.sqlNull() +"(data_type,' ') d_type, " +
                "            " +InnDatabase.sqlNull() +"(data_source,' ') d_source, is_hidden2, " +
                "     "+InnDatabase.sqlNull() +"(sort_order,1000000) s_order, " +
                             PRIORITY +" priority," +
                "     pattern" +
                "   FROM " +InnDatabase.GetTableName("PROPERTY") + 
                "   WHERE source_id=@relship_it_id" +
                "   UNION" +
                "   SELECT name, id, " +
                                InnDatabase.sqlNull() +"(" + string.Format(CultureInfo.InvariantCulture, "IsNull({0}, {1})", I18NHelper.GetRealColumnNm("label"), I18NHelper.GetDefaultColumnNm("label")) + ",name) label," +
                "     '1' is_related, " +
                            InnDatabase.sqlNull() +"(column_width,'120') column_width, " +
                "     " +InnDatabase.sqlNull() +"(data_type,' ') d_type, " +
                "            " +InnDatabase.sqlNull() +"(data_source,' ') d_source, is_hidden2, " +
                "     "+InnDatabase.sqlNull() +"(sort_order,1000000) s_order, 2 priority, " +
                "     pattern" +
                "   FROM " +InnDatabase.GetTableName("PROPERTY") + 
                "   WHERE source_id=@related_it_id" + ") tmp" +
                "   WHERE "  +InnDatabase.sqlNull()+"(is_hidden2,'0')='0' " +
                "   ORDER BY priority, s_order, name";

            // The relationship item type id is always bound; the related type id is only bound
            // when the union query that uses it is kept.
            InnovatorDBCommandParameterCollection iParams = new InnovatorDBCommandParameterCollection();
            iParams.Add("@relship_it_id", InnovatorDataType.item_, relTypeID);

            // When a related type exists, column index 0 is reserved for the lock icon, so
            // property columns are keyed from 1. For example, three properties are keyed 1, 2, 3
            // and count ends at 4.
            int count = 0;
            if (isRelated)
            {
                count = count + 1;
                iParams.Add("@related_it_id", InnovatorDataType.item_, relatedTypeId);
            }
            else
            {
                // Without a related type, only relationship properties are queried, so there is no
                // priority column and the order is just sort order then name.
                query = " SELECT * FROM (" +
                    "   SELECT name, id, " +
                                    InnDatabase.sqlNull() +"(" + string.Format(CultureInfo.InvariantCulture, "IsNull({0}, {1})", I18NHelper.GetRealColumnNm("label"), I18NHelper.GetDefaultColumnNm("label")) + ",name) label," +
                    "     '0' is_related, " +
                                InnDatabase.sqlNull() +"(column_width,'120') column_width, " +
                    "     " +InnDatabase.sqlNull() +"(data_type,' ') d_type, " +
                    "            " +InnDatabase.sqlNull() +"(data_source,' ') d_source, is_hidden2, " +
                    "     "+InnDatabase.sqlNull() +"(sort_order,1000000) s_order, pattern" + 
                    "   from " + InnDatabase.GetTableName("Property") + 
                    "   WHERE source_id=@relship_it_id) tmp" +
                    "   WHERE "  +InnDatabase.sqlNull()+"(is_hidden2,'0')='0' " +
                    "   ORDER BY s_order, name";
            }
            rs = conn.ExecuteSelectCommand(query, iParams);

            mergedValues.Remove(0, mergedValues.Length);
            if (isRelated)
            {
                // The extra empty header cell sits above the lock-icon column.
                mergedValues.Append("<tr><th>&nbsp;</th>");
            }
            else
            {
                mergedValues.Append("<tr>");
            }
            
            // Maps a column index to the metadata one property needs when its cells are rendered
            // below.
            Hashtable propsData = new Hashtable();

            while(!rs.Eof)
            {
                string qry_name = Conversions.ToString(rs["name"]);
                string propID = Conversions.ToString(rs["id"]);
                string qry_data_type = Strings.Trim(Conversions.ToString(rs["d_type"]));
                string qry_data_source = Strings.Trim(Conversions.ToString(rs["d_source"]));
                string qry_list = "";
                string qry_itemTypeTblName = "";
                string qry_label = Conversions.ToString(rs["label"]);
                string qry_width = Conversions.ToString(rs["column_width"]);
                string qry_date_pattern = Conversions.ToString(rs["pattern", ""]);
                // D marks a property of the relationship item and R a property of the related
                // item. It is stored in slot 2 as qry_hide and later chooses which element a cell
                // reads from.
                string isRelatedPropertyFlag = string.Compare(Conversions.ToString(rs["is_related"]), "1", false, CultureInfo.InvariantCulture) != 0 ? "D" : "R";
                string qry_hide = Conversions.ToString(isRelatedPropertyFlag);
                ItemTypeInfo propDataSourceTypeInf = null;
                // For item-valued properties with a data source, the target item type's name and
                // table name are resolved. A non-empty table name in slot 6 later enables the
                // keyed-name display.
                if (string.Compare(qry_data_type, "item", false, CultureInfo.InvariantCulture) == 0 && !string.IsNullOrEmpty(qry_data_source))
                {
                    propDataSourceTypeInf = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, qry_data_source);
                    qry_list = propDataSourceTypeInf.Name;
                    qry_itemTypeTblName = InnDatabase.GetTableName(propDataSourceTypeInf.Instance_data);
                }
                // Slot layout: 0 name, 1 property id, 2 D/R flag, 3 data type, 4 data source id, 5
                // data source type name, 6 data source table name, 7 date pattern.
                propsData.Add(count, new string[]{qry_name , propID , qry_hide, qry_data_type, qry_data_source, qry_list, qry_itemTypeTblName, qry_date_pattern});

                // Header cells carry the stored column width; the label is HTML-encoded.
                mergedValues.Append("<th width='");
                mergedValues.Append(Conversions.ToString(qry_width));
                mergedValues.Append("'>");
                mergedValues.Append(System.Net.WebUtility.HtmlEncode(qry_label));
                mergedValues.Append("</th>");
                count = count + 1;
                rs.MoveNext();
            }
            // The header row is emitted as its own CDATA section, and the builder is emptied
            // before the data rows.
            mergedValues.Append("</tr>");
            root.AppendChild(outDom.CreateCDataSection(mergedValues.ToString()));
            mergedValues.Remove(0, mergedValues.Length);

            // Paging values are read again from the table element and clamped to 2147483647 on
            // overflow, as in PopulateRelationshipsGrid.
            long psize = -1;
            long page = -1;
            try
            {
                psize = (Int32)Conversions.ToInteger(XML.GetNodeElement(tableNd, "pagesize"));
            }
            catch(OverflowException)
            {
                psize = 2147483647;
            }
            try
            {
                page = (Int32)Conversions.ToInteger(XML.GetNodeElement(tableNd, "page"));
            }
            catch (OverflowException)
            {
                page = 2147483647;
            }
            XmlDocument inDom1 = CreateXMLDocument();
            XmlDocument resHolder1 = CreateXMLDocument();
            XmlDocument resHolder2 = CreateXMLDocument();

            // relas_only='1' together with the nested Relationships Item asks for the parent's
            // rows of this relationship type only. Paging is applied to the relationship rows, and
            // related_expand='0' keeps related_id unexpanded.
            inDom1.LoadXml("<Item type='" + CCO.XML.EscapeXmlAttribute(type) + "' id='" + CCO.XML.EscapeXmlAttribute(itemID) + "' action='get' relas_only='1'>" +
                "  <Relationships>" +
                "    <Item type='" + relTypeName + "' related_expand='0' " +
                "        pagesize='" + Conversions.ToString(psize) + "' page='" + Conversions.ToString(page) + "' />" +
                "  </Relationships>" +
                "</Item>");
            resHolder1.LoadXml("<Empty />");
            GetItemInternal(inDom1, resHolder1);
            
            // A fault in the relationship get replaces the whole output; nothing built so far
            // survives.
            if(XML.HasNonZeroFault(resHolder1))
            {
                XML.CopyXmlDocument(outDom, resHolder1);
                return;
            }

            XmlElement nodeRelationship = null;
            XmlElement elem = null;
            var relationships = resHolder1.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='" + relTypeName + "']");
            // This Innovator instance is only used for its I18N session context, which localizes
            // float, decimal and date cells below.
            IOMConnection iomConnection = new IOMConnection(CCO);
            Innovator innovator = new Innovator(iomConnection);
            I18NSessionContext i18nContext = innovator.getI18NSessionContext();
            // Related items are fetched in one bulk request and grafted into each row's
            // related_id, the same way PopulateRelationshipsGrid does it.
            if (isRelated && relationships.Count > 0)
            {
                inDom1.LoadXml("<Item type='" + relatedTypeName + "' action='get' source_id='" + CCO.XML.EscapeXmlAttribute(itemID) + "' relationship_type='" + relTypeTableName + "' />");
                resHolder2.LoadXml("<Empty />");
                GetItemInternal(inDom1, resHolder2);
                foreach (XmlElement nodeRelationship_loopVariable in relationships)
                {
                    nodeRelationship = nodeRelationship_loopVariable;
                    elem = nodeRelationship;
                    string relatedItemId = XML.GetNodeElement(elem, "related_id");
                    if (!String.IsNullOrEmpty(relatedItemId))
                    {
                        XmlElement nodeRelated = (XmlElement)resHolder2.SelectSingleNode("//Result/Item[@type='" + relatedTypeName + "' and @id='" + relatedItemId + "']");
                        if (nodeRelated != null)
                        {
				            XML.SetItemProperty(elem, "related_id", "");
                            elem.SelectSingleNode("related_id").AppendChild(elem.OwnerDocument.ImportNode(nodeRelated, true));
                        }
                    }
                }
            }

            // Each relationship row becomes one `<tr>`: first the lock cell when related, then one
            // cell per property column.
            foreach (XmlElement nodeRelationship_loopVariable in relationships)
            {
                nodeRelationship = nodeRelationship_loopVariable;
                elem = nodeRelationship;
                // p restarts per row and is advanced past the lock column, so it lines up with the
                // propsData keys.
                p = 0;

                XmlElement nodeRelated = (XmlElement)elem.SelectSingleNode("related_id/Item");
                if (isRelated)
                {
                    string lockState = null;
                    // The icon describes the related item, not the relationship. NullRelated marks
                    // a missing related item and a blank cell means not locked. LockedByMe means
                    // locked_by_id equals the current user id, and LockedByOthers covers any other
                    // locker.
                    if (nodeRelated == null)
                    {
                        lockState = "../images/NullRelated.svg";
                    }
                    else
                    {
                        lockState = XML.GetNodeElement(nodeRelated, "locked_by_id");
                        if (String.IsNullOrEmpty(lockState))
                        {
                            lockState = "";
                        }
                        else if (string.Compare(lockState, CCO.Variables.GetUserID(), false, CultureInfo.InvariantCulture) == 0)
                        {
                            lockState = "../images/LockedByMe.svg";
                        }
                        else
                        {
                            lockState = "../images/LockedByOthers.svg";
                        }
                    }
                    mergedValues.Append("<tr>");
                    mergedValues.Append("\r\n");
                    mergedValues.Append("<td>");
                    if (String.IsNullOrEmpty(lockState))
                    {
                        mergedValues.Append("&nbsp;");
                    }
                    else
                    {
                        mergedValues.Append("<img src='");
                        // A single quote in the path would end the src attribute early, so it is
                        // replaced before the path is written.
                        mergedValues.Append(lockState.Replace("'", "&quot;"));
                        mergedValues.Append("' />");
                    }
                    mergedValues.Append("</td>");
                    mergedValues.Append("\r\n");
                    p = p + 1;
                }
                // With no property columns the row holds at most the lock cell.
                if(propsData.Count > 0)
                {
                    // The parameter set is reused for the keyed-name query with one @id parameter,
                    // whose value is reset for every cell.
                    iParams.Clear();
                    iParams.Add("@id", InnovatorDataType.item_, "");

                    // Walks the property columns from the current p up to count-1, matching the
                    // keys propsData was filled with.
                    for (; p <= count-1; p++ )
                    {
                        string[] propInfo = (string[])propsData[p];
                        string name = propInfo[0];
                                string colData_type = propInfo[3];
                                string colData_source = propInfo[4];
                        InnovatorDataType colDataType = DataTypesConverter.StringToInnDataTypes(colData_type);
                        string qry_itemTypeTblName = propInfo[6];
                        string qry_date_pattern = propInfo[7];

                        XmlElement targetNodeRelated = null;
                        string curValue = null;
                        // R columns read from the grafted related item and D columns from the
                        // relationship row. A missing related item yields an empty cell.
                        if (String.Compare(propInfo[2], "R", false, CultureInfo.InvariantCulture) == 0)
                            targetNodeRelated = nodeRelated;
                        else
                            targetNodeRelated = elem;
                        if(targetNodeRelated == null)
                            curValue = "";
                        else
                            curValue = XML.GetNodeElement(targetNodeRelated, name);
                        // keyed_name is the text shown in the cell; it starts as the raw stored
                        // value and the branches below may replace it.
                        string keyed_name = curValue;
                        bool keyedNameIsMarkup = false;
                        iParams[0].Value = curValue;

                        // For item-valued columns whose data source resolved, the nested element's
                        // keyed_name attribute is shown, falling back to the raw id when that
                        // attribute is missing or empty.
                        if (colDataType == InnovatorDataType.item_ && !String.IsNullOrEmpty(curValue))
                        {
                            var nestedItem = (XmlElement)targetNodeRelated.SelectSingleNode(name);
                            if (!string.IsNullOrEmpty(curValue) && !string.IsNullOrEmpty(qry_itemTypeTblName))
                            {
                                if (nestedItem != null)
                                {
                                    keyed_name = nestedItem.GetAttribute("keyed_name");
                                }
                                if (string.IsNullOrEmpty(keyed_name))
                                {
                                    keyed_name = curValue;
                                }

                                // Only for the Property relationship, where each row describes a
                                // property. The row's own data_type decides which table holds the
                                // keyed name of the id in this cell.
                                if (string.Compare(relTypeName, "Property", false, CultureInfo.InvariantCulture) == 0)
                                {
                                    InnovatorDataType propDataType = DataTypesConverter.StringToInnDataTypes(XML.GetNodeElement(elem, "data_type"));
                                    switch (propDataType)
                                    {
                                        // only lists could be keyed (item)
                                        case InnovatorDataType.list_:
                                        case InnovatorDataType.color_list_:
                                        case InnovatorDataType.filter_list_:
                                        case InnovatorDataType.sequence_:
                                        case InnovatorDataType.foreign_:

                                            // LIST is the default table; sequence values are
                                            // looked up in SEQUENCE and foreign values in
                                            // PROPERTY.
                                            string tbl_name = InnDatabase.GetTableName("LIST");
                                            if (propDataType == InnovatorDataType.sequence_)
                                            {
                                                tbl_name = InnDatabase.GetTableName("SEQUENCE");
                                            }
                                            else if (propDataType == InnovatorDataType.foreign_)
                                            {
                                                tbl_name = InnDatabase.GetTableName("PROPERTY");
                                            }
                                            query = " SELECT keyed_name FROM " + tbl_name + " WHERE id=@id";
                                            rs = conn.ExecuteSelectCommand(query, iParams);
                                            if (!rs.Eof)
                                            {
                                                // If the lookup returns no row, the earlier
                                                // keyed_name stays; if the value is null, the raw
                                                // value is used.
                                                keyed_name = Conversions.ToString(rs[0, curValue]);
                                            }
                                            break;
                                        default:
                                            break;
                                    }
                                }
                            }
                        }
                        else if (colDataType == InnovatorDataType.list_)
                        {
                            // List columns show the label of the matching list value. If several
                            // values match, the last one wins; if none match, the raw value stays.
                            var listInf = CCO.Cache.GetListFromCache(colData_source, CriteriaType.Id);
                            ListInfo.value matchedValue = null;
						    for (int valueInd = 0; valueInd <= listInf.ValueArr.Length - 1; valueInd++)
						    {
							    if (string.Compare(listInf.ValueArr[valueInd].Value, curValue, false, CultureInfo.InvariantCulture) == 0)
								    matchedValue = listInf.ValueArr[valueInd];
						    }
                            if (matchedValue != null)
                                keyed_name = matchedValue.Label;
                        }
                        else if(colDataType == InnovatorDataType.boolean_)
                        {
                            // A value of exactly "1" renders a checked, disabled checkbox and
                            // anything else an unchecked one. The markup flag keeps it from being
                            // HTML-encoded below.
                            keyed_name = (string.Compare(curValue,"1",false,CultureInfo.InvariantCulture) != 0) ? "<input type='checkbox' disabled />" : "<input type='checkbox' disabled checked />";
                            keyedNameIsMarkup = true;
                        }
                        else if (colDataType == InnovatorDataType.float_ || colDataType == InnovatorDataType.decimal_)
                        {
                            //Localize Floats columns
                            if (!string.IsNullOrEmpty(curValue))
                            {
                                // Stored neutral-format numbers are converted to the session's
                                // display format; no pattern is passed.
                                keyed_name = i18nContext.ConvertFromNeutral(
                                    curValue,
                                    DataTypesConverter.InnDataTypesToString(colDataType),
                                    null);
                            }
                        }
                        else if(colDataType == InnovatorDataType.image_)
                        {
                            // Image columns turn a non-empty value into an img tag with the
                            // HTML-encoded path.
                            if(!string.IsNullOrEmpty(keyed_name))
                            {
                                 keyed_name = "<img src='" + System.Net.WebUtility.HtmlEncode(keyed_name) + "' />";
                                 keyedNameIsMarkup = true;
                            }
                        }
                        else if (colDataType == InnovatorDataType.date_ && !string.IsNullOrEmpty(curValue))
                        {
                            // Dates are converted from neutral form with the UI date pattern
                            // derived from the property's pattern.
                            keyed_name = i18nContext.ConvertFromNeutral(
                                curValue,
                                "date",
                                i18nContext.GetUIDatePattern(qry_date_pattern));
                        }
                        // Nulls are normalized to empty strings before encoding and newline
                        // replacement.
                        if (curValue == null)
                            curValue = "";
                        if (keyed_name == null)
                            keyed_name = "";
                        // Only plain text is encoded; the checkbox and img markup built above must
                        // pass through unchanged.
                        if (!keyedNameIsMarkup)
                            keyed_name = System.Net.WebUtility.HtmlEncode(keyed_name);
                        // Newlines are replaced after encoding, so a cell's text stays on one line
                        // with a literal backslash-n in place of each line break.
                        curValue = crLfReg.Replace(curValue, "\\n");
                        keyed_name = crLfReg.Replace(keyed_name, "\\n");

                        // An empty cell gets a non-breaking space as its content.
                        if (string.Compare(keyed_name,"",false,CultureInfo.InvariantCulture) == 0) 
                            keyed_name = "&nbsp;";

                        mergedValues.Append("<td>");
                        mergedValues.Append(keyed_name);
                        mergedValues.Append("</td>");
                    }
                }
                mergedValues.Append("</tr>");

                // Each row becomes its own CDATA section, and the builder is emptied for the next
                // row.
                root.AppendChild(outDom.CreateCDataSection(mergedValues.ToString()));
                mergedValues.Remove(0, mergedValues.Length);
            }
            
            // The closing tags are a separate CDATA section appended after all rows.
            root.AppendChild(outDom.CreateCDataSection("</table><br />"));
        }

        internal void GetMainTreeItems(XmlDocument outDom)
        {
            // Passes whether the current user holds the root identity to TOCTree, which fills
            // outDom.
            TOCTree.GetTOCTree(InnDatabase, outDom, Permissions.UserHasRootIdentityInternal());
        }

        /// <summary>
        /// Builds an editable grid of the classification-specific properties of the requested item.
        /// It writes three fixed columns: label, value and sort order. It adds one row per property
        /// whose class path is not the root and passes the LtOrEq test against the item's
        /// classification. List-typed properties also get a `&lt;list&gt;` of options and a
        /// listsInfo entry linking the row to a list number.
        /// </summary>
        internal void GenerateParametersGrid(XmlDocument inDom, XmlDocument outDom)
        {
            XmlElement getItemByIdResult = CCO.XML.GetNotNullRequestItem(inDom);

            ItemTypeInfo itemTypeInf = CCO.Cache.GetItemTypeFromCache(getItemByIdResult);

            // outDom is first loaded with the bare table; rows, lists and the final wrapper are
            // added to this document in place.
            outDom.LoadXml(
            "<table delim='|' editable='true' font='Arial-8' " +
                "       draw_grid='true' enableHtml='false' " +
                "       enterAsTab='false'  bgInvert='false' " +
                "       onStart='onGridLoad' onEditCell='onParamsGridCellEdit' onXMLLoaded='onXmlLoaded' " +
                "       onKeyPressed='onGridKeyPressed'>" +
            "<thead>" +
                    "	<th align='center'>Property</th>" +
                    "	<th align='center'>Value</th>" +
                    "	<th align='center'>Sort order</th>" +
            "</thead>" +
            "<columns>" +
            "	<column width='20%' edit='NOEDIT' align='left' order='0'/>" +
            "	<column width='70%' edit='FIELD' align='left' order='1'/>" +
            "	<column width='10%' edit='NOEDIT' align='left' order='2'/>" +
            "</columns>" +
            "<listsInfo>" +
            "</listsInfo>" +
            "</table>");

            // With no matching classification, or when the classification is the root, the method
            // returns with outDom holding just the header-only table.
            ClassStructureItem classification = itemTypeInf.ClassStructure.Item(XML.GetNodeElement(getItemByIdResult, "classification"));
            if (classification == null || classification.ParentStructureItem == null)
            {
                return;
            }

            XmlNode propsList = outDom.SelectSingleNode("/table");

            // rowNode and its three cells are templates that are changed per property and appended
            // as deep clones, so each appended row is an independent snapshot.
            XmlElement rowNode = outDom.CreateElement("tr");
            XmlElement lbl = outDom.CreateElement("td");
            lbl.SetAttribute("align", "left");
            XmlElement fdt = outDom.CreateElement("td");
            XmlElement sorder = outDom.CreateElement("td");
            sorder.SetAttribute("align", "left");

            rowNode.AppendChild(lbl);
            rowNode.AppendChild(fdt);
            rowNode.AppendChild(sorder);

            // listNd and listItem are likewise reusable templates, filled and cloned for each
            // list.
            XmlElement listNd = outDom.CreateElement("list");
            XmlElement listItem = outDom.CreateElement("listitem");

            XmlNode listsNd = propsList.SelectSingleNode("listsInfo");
            XmlElement listIndNd = outDom.CreateElement("list");
            int listNdInd = 0;
            // Keyed by data type plus data source; an entry holds the list number and a stored
            // copy of the list node.
            Hashtable listOfDataListsFound = new Hashtable();

            PropertyInfo prop = null;
            PropertiesList props = itemTypeInf.GetProperties(CCO.Cache);
            for (int j = 0; j <= props.Count - 1; j++)
            {
                prop = props[j];
                ClassStructureItem propClassPath = itemTypeInf.ClassStructure.Item(prop.Class_path);
                // Properties without a class path item, or whose class path is the root, get no
                // row.
                if (propClassPath != null && propClassPath.ParentStructureItem != null && itemTypeInf.ClassStructure.LtOrEq(propClassPath, classification))
                {
                    string propLabel = prop.Label;
                    string propName = prop.Name;
                    long? propSortOrder = prop.Sort_order;
                    if (string.IsNullOrEmpty(propLabel))
                        propLabel = propName;
                    InnovatorDataType proData_Type = prop.Data_type;
                    string propDataSource = prop.Data_source;
                    string propID = prop.Id;

                    rowNode.SetAttribute("id", propID);
                    // The action attribute holds the property name wrapped in single quotes, for
                    // example 'length'.
                    rowNode.SetAttribute("action", "'" + propName + "'");

                    lbl.InnerText = propLabel;
                    fdt.SetAttribute("fdt", DataTypesConverter.InnDataTypesToString(proData_Type));
                    sorder.InnerText = propSortOrder.HasValue ? propSortOrder.ToString() : "";

                    switch (proData_Type)
                    {
                        case InnovatorDataType.list_:
                        case InnovatorDataType.color_list_:
                        case InnovatorDataType.filter_list_:
                        case InnovatorDataType.mv_list_:
                            // A filter list with no data source gets no list, but its row is still
                            // appended after the switch.
                            if (proData_Type == InnovatorDataType.filter_list_ && string.IsNullOrEmpty(propDataSource))
                            {
                                break;
                            }

                            string ndKey = Conversions.ToString(proData_Type) + ":" + propDataSource;
                            object[] listNum_ListInnerItems = null;
                            // When the key is already in listOfDataListsFound, the stored list
                            // number and node are used. Otherwise a new list is built and takes
                            // the next number.
                            if (listOfDataListsFound.Contains(ndKey))
                            {
                                listNum_ListInnerItems = (object[])listOfDataListsFound[ndKey];
                            }
                            else
                            {
                                // Clearing InnerText removes the options left in the template by
                                // the previous list.
                                listNd.InnerText = "";
                                listNd.SetAttribute("id", listNdInd.ToString(CultureInfo.InvariantCulture));
                                // List must have empty value. Because user has ability to clean column/property
                                // But multivalued list mustn't have empty string, because user hasn't ability to 
                                // clean values, he has ability to "Clear" all values. If there is empty value
                                // then some weird behavior could be done, for example if remove last empty
                                // input from the editor and leave only one non-empty input then "<p/>" will
                                // be saved on server because of empty string
                                if (proData_Type != InnovatorDataType.mv_list_)
                                {
                                    listItem.SetAttribute("value", "");
                                    listItem.SetAttribute("label", "");
                                    listNd.AppendChild(listItem.CloneNode(true));
                                }

                                ListInfo propList = CCO.Cache.GetListFromCache(propDataSource, CriteriaType.Id);
                                if (propList != null)
                                {
                                    XmlElement[] listItems = null;
                                    XmlElement listValueNd = null;
                                    // Filter lists take their options from the FilterValue
                                    // relationships and other lists from the Value relationships.
                                    if (proData_Type == InnovatorDataType.filter_list_)
                                    {
                                        listItems = propList.GetRelationships(ListInfo.TypeOfRelationship.FilterValue, "", CCO);
                                    }
                                    else
                                    {
                                        listItems = propList.GetRelationships(ListInfo.TypeOfRelationship.Value, "", CCO);
                                    }
                                    foreach(XmlElement listNd_loopVariable in listItems)
                                    {
                                        listValueNd = listNd_loopVariable;
                                        string currentValue = XML.GetNodeElement(listValueNd, "value");
                                        string label = XML.GetNodeElement(listValueNd, "label");
                                        // An option without a label shows its value.
                                        if (string.IsNullOrEmpty(label))
                                            label = currentValue;
                                        listItem.SetAttribute("value", currentValue);
                                        listItem.SetAttribute("label", label);
                                        listNd.AppendChild(listItem.CloneNode(true));
                                    }
                                }
                                // The cloned node, not the template, is kept, because the template
                                // is cleared for the next list.
                                listNum_ListInnerItems = new object[] { listNdInd, listNd.CloneNode(true) };
                                listNdInd++;
                            }

                            // Each list row gets a listsInfo entry pairing its row id with its
                            // list number, and a copy of the list itself is appended to the table.
                            listIndNd.SetAttribute("rowID", propID);
                            int listNumber = Conversions.ToInteger(listNum_ListInnerItems[0]);
                            listIndNd.SetAttribute("listNumber", Conversions.ToString(listNumber));
                            listsNd.AppendChild(listIndNd.CloneNode(true));
                            XmlElement storedListNd = (XmlElement)listNum_ListInnerItems[1];
                            propsList.AppendChild(storedListNd.CloneNode(true));
                            break;

                        default:
                            break;
                    }

                    // The row is appended after any list it uses, as a clone of the current
                    // template state.
                    propsList.AppendChild(rowNode.CloneNode(true));
                }
            }

            // The table element captured before the wrapper is built is moved under the element
            // MakeBordersInternal returns.
            XmlElement outputRoot = outDom.DocumentElement;
            XmlElement curOutputRootElem = MakeBordersInternal(outDom);
            curOutputRootElem.AppendChild(outputRoot);

        }

        /// <summary>
        /// Builds the `&lt;tabbar&gt;` for the requested item. A Parameters tab is added when the
        /// item type has classifications. One tab is added per relationship type that is not hidden
        /// in all views, not named Workflow, has a source, and is not hidden in "tab view". Mutual
        /// exclusions between tabs and, when an item id is given, existing relationship counts are
        /// attached. The tabs are then sorted by sort_order with XSLT.
        /// </summary>
        internal void GenerateRelationshipsTabbar(XmlDocument inDom, XmlDocument outDom)
        {
            XmlElement getItemByIdResult = CCO.XML.GetNotNullRequestItem(inDom);
            string itemId = getItemByIdResult.GetAttribute("id");
            ItemTypeInfo itemTypeInf = CCO.Cache.GetItemTypeFromCache(getItemByIdResult);
            string itemTypeID = itemTypeInf.Id;
            // A class structure holding more than one item is taken to mean the item type has
            // classifications.
            bool classificationsExist = itemTypeInf.ClassStructure.Items.Count > 1;


            XmlDocument tabsDom = CreateXMLDocument();
            tabsDom.LoadXml("<tabbar/>");
            XmlElement rootTabNd = tabsDom.DocumentElement;
            XmlElement tab0 = tabsDom.CreateElement("tab");
            XmlElement curTab = null;
            if(classificationsExist)
            {
                curTab = (XmlElement)tab0.CloneNode(true);
                curTab.SetAttribute("label", "Parameters");
                curTab.SetAttribute("id", "Parameters");
                rootTabNd.AppendChild(curTab);
            }

            // Physical names of the tables holding hide-in settings and tab exclusions, used in
            // the raw SQL below.
            string rHid = InnDatabase.GetTableName("HIDE_IN");
            string rTab = InnDatabase.GetTableName("EXCLUSION");

            string query = null;
            InnovatorDatabase conn = InnDatabase;
            InnovatorDataSet rs = null;
            InnovatorDBCommandParameterCollection iParams = new InnovatorDBCommandParameterCollection();

            RelTypesList relTypesList = CCO.Cache.GetRelTypesListFromCache(itemTypeID, true);
		    
		    List<string> idsList = new List<string>();
            RelationshipTypeInfo relationshipInf = null;
            int i = 0;
            int j = 0;


            for (i = 0; i <= relTypesList.Count - 1; i++)
            {
                relationshipInf = relTypesList[i];
                bool isGoodRelType = true;
                // Relationship types hidden everywhere, and the one named Workflow, never get a
                // tab; types with no Source_id are also skipped.
                if (relationshipInf.Hide_in_all || string.Compare(relationshipInf.Name, "Workflow", false, CultureInfo.InvariantCulture) == 0)
                {
                    isGoodRelType = false;
                }
                if (isGoodRelType && !string.IsNullOrEmpty(relationshipInf.Source_id))
                {
                    idsList.Add(relationshipInf.Id);
                }
            }

            string opId = "";
            string idListParamName = "@ids";
            string pairsIdList = null;
            
            if (idsList.Count > 0)
            {
                pairsIdList = string.Join(",", idsList);
                // IsIdListStandard checks the joined ids and fills opId with the text placed
                // inside IN (...). The ids travel as the @ids text parameter, and a list it
                // rejects raises an ArgumentException.
                if (InnDatabase.IsIdListStandard(ref pairsIdList, idListParamName,ref opId))
                {
			        iParams.Clear(); 
			        iParams.Add(idListParamName, InnovatorDataType.text_).Value = pairsIdList;
                }
                else
                {
                    throw new ArgumentException("Corrupted db. Non standard IDList=" + pairsIdList);
                }
            
                // Relationship types with a hide-in row for "tab view" are removed from the
                // candidate list.
                query = " SELECT r.id FROM " + InnDatabase.GetTableName("RelationshipType") + " r INNER JOIN " + rHid + " h ON r.id=h.source_id WHERE r.id IN (" + opId +") AND h.hide_in=@hide_in";

                iParams.Add("@hide_in", InnovatorDataType.string_, "tab view");
                rs = conn.ExecuteSelectCommand(query, iParams);

                while (!rs.Eof)
                {
                    j = idsList.IndexOf(Conversions.ToString(rs[0]));
                    if (j > -1)
                    {
                        idsList.RemoveAt(j);
                    }
                    rs.MoveNext();
                }
            }

            // Tabs are appended in cache order for every id still in idsList; the XSLT below puts
            // them in sort_order order.
            for (i = 0; i <= relTypesList.Count - 1; i++)
            {
                relationshipInf = relTypesList[i];
                if (idsList.IndexOf(relationshipInf.Id) > -1)
                {
			        string rt_lbl = relationshipInf.Label;
                    string rt_sortorder = null;
			        // A missing sort order becomes "0".
			        if (relationshipInf.Sort_orderIsNull)
			        {
				        rt_sortorder = "0";
			        }
			        else
			        {
                        rt_sortorder = Conversions.ToString(relationshipInf.Sort_order);
			        }
			        // A relationship type without a label shows its name.
			        if (string.IsNullOrEmpty(rt_lbl))
			        {
				        rt_lbl = relationshipInf.Name;
			        }
			        curTab = (XmlElement)tab0.CloneNode(true);	
			        curTab.SetAttribute("id",relationshipInf.Id);
			        curTab.SetAttribute("label",rt_lbl);
			        curTab.SetAttribute("sort_order", rt_sortorder);
			        curTab.SetAttribute("type_name", relationshipInf.Itemtype_name);
			        rootTabNd.AppendChild(curTab);
                }
            }

            // The id parameter is rebuilt because idsList may have shrunk since the first query.
            if (idsList.Count > 0)
            {
                pairsIdList = string.Join(",", idsList);
                opId = "";
		        if(InnDatabase.IsIdListStandard(ref pairsIdList, idListParamName,ref opId))
		        {
                    iParams.Clear();
			        iParams.Add(idListParamName, InnovatorDataType.text_).Value = pairsIdList;
		        }
		        else
		        {
			        throw new ArgumentException("Corrupted db. Non standard IDList=" + pairsIdList);
		        }
                
                // Only exclusion pairs where both ends are visible tabs are read.
                query = " SELECT source_id, related_id " + 
                        " FROM " + rTab + 
                        " WHERE source_id IN (" + opId + ") AND related_id IN (" + opId + ")";
                        
                rs = conn.ExecuteSelectCommand(query, iParams);
                // Collects each distinct tab id taking part in any exclusion; only these tabs get
                // a relationship count below.
                List<string> tabsWithExclusions = new List<string>();

                if(!rs.Eof)
                {
                    XmlElement exlsNd = null;
                    XmlElement exlsItemNd = null;

                    while (!rs.Eof)
                    {
                        string sourceId = Conversions.ToString(rs["source_id"]);
                        string relationsips = Conversions.ToString(rs["related_id"]);
                        if (tabsWithExclusions.IndexOf(sourceId) < 0)
                        {
                            tabsWithExclusions.Add(sourceId);
                        }
                        if (tabsWithExclusions.IndexOf(relationsips) < 0)
                        {
                            tabsWithExclusions.Add(relationsips);
                        }
                        
                        // Each pair is written in both directions. For a row (A, B), tab B first
                        // gets exclude_tab A, then after the swap tab A gets exclude_tab B.
                        for (i = 0; i <= 1; i++)
                        {

                            if (i == 1)
                            {
                                string s = relationsips;
                                relationsips = sourceId;
                                sourceId = s;
                            }
                            
                            // The exclusions element is created on first use for a tab and reused
                            // for later pairs.
                            exlsNd = (XmlElement)rootTabNd.SelectSingleNode("tab[@id='" + relationsips + "']/exclusions");

                            if (exlsNd == null)
                            {
                                exlsNd = (XmlElement)rootTabNd.SelectSingleNode("tab[@id='" + relationsips + "']").AppendChild(tabsDom.CreateElement("exclusions"));
                            }

                            exlsItemNd =  tabsDom.CreateElement("exclude_tab");
                            exlsItemNd.SetAttribute("id", sourceId);
                            exlsNd.AppendChild(exlsItemNd);
                        }
                        rs.MoveNext();
                    }

                }

                // Counts are only queried for a saved item, identified by its id, and only when
                // some tab takes part in an exclusion.
                if (!string.IsNullOrEmpty(itemId) && tabsWithExclusions.Count > 0)
                {
                    StringBuilder sql = new StringBuilder();

                    // Builds one COUNT(*) per excluded tab, joined with UNION ALL and all filtered
                    // by the same @id. For tabs [A, B] it gives "SELECT COUNT(*) FROM a WHERE
                    // source_id=@id UNION ALL SELECT COUNT(*) FROM b WHERE source_id=@id".
                    for (i = 0; i <= tabsWithExclusions.Count - 1; i++)
                    {
                        for (j = 0; j <= relTypesList.Count - 1; j++)
                        {
                            relationshipInf = relTypesList[j];
                            if (string.Compare(tabsWithExclusions[i], relationshipInf.Id, false, CultureInfo.InvariantCulture) == 0)
                            {
                                if (sql.Length > 0)
                                {
                                    sql.Append(" UNION ALL ");
                                }
                                sql.Append("SELECT COUNT(*) FROM ");
                                sql.Append(InnDatabase.GetTableName(relationshipInf.Instance_data));
                                sql.Append(" WHERE source_id=@id");
                            }
                        }
                    }

                    iParams.Clear();
                    iParams.Add("@id", InnovatorDataType.item_, itemId);
                    rs = conn.ExecuteSelectCommand(sql.ToString(), iParams);
                    
                    // The i-th result row is written onto the tab whose id is the i-th entry of
                    // tabsWithExclusions.
                    i = 0;
                    while(!rs.Eof)
		            {
			            XmlElement curTabNd = (XmlElement)rootTabNd.SelectSingleNode("tab[@id='" + tabsWithExclusions[i] + "']");
			            curTabNd.SetAttribute("relationships_in_db", Conversions.ToInteger(rs[0]).ToString(CultureInfo.InvariantCulture));
                        i = i + 1;
                        rs.MoveNext();
		            }
                }
            }
		    // Copies every tab element whole, exclusions included, and orders the tabs numerically
		    // by their sort_order attribute.
		    String scriptToSort = "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>" +
						    "<xsl:template match='/tabbar'>" +
						    " <tabbar>"+
						    " <xsl:apply-templates select='tab'>"+
						    "   <xsl:sort data-type='number' select='@sort_order'/>"+
						    " </xsl:apply-templates>"+
						    " </tabbar>"+
						    "</xsl:template>"+
						    "<xsl:template match='tab'>" +
						    " <xsl:copy-of select='.'/>"+
						    "</xsl:template>"+
						    "</xsl:stylesheet>";
		    // Any exception from loading or running the stylesheet becomes a fault in outDom
		    // carrying the exception message, and no tabbar is written.
		    try
		    {
			    XslCompiledTransform xslt = new XslCompiledTransform();
                using (TextReader reader = new StringReader(scriptToSort))
                {
                    xslt.Load(new XmlTextReader(reader), null, null);
                }
			    
			    using (StringWriter wrt = new StringWriter(CultureInfo.InvariantCulture))
			    {
			        xslt.Transform(rootTabNd.OwnerDocument.CreateNavigator(), null, wrt);
			        tabsDom.LoadXml(wrt.ToString());
			    }
			    
				// The sorted tabbar is imported into outDom under the wrapper element.
				XmlElement curTabRootElem = MakeBordersInternal(outDom);
				curTabRootElem.AppendChild(outDom.ImportNode(tabsDom.DocumentElement, true));
		    }
		    catch(Exception e)
		    {
                string errorDetail = CCO.ErrorLookup.Lookup("GenerateRelationshipsTabbar_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorDetail, "Xsl transformation failed: " + e.Message);
		    }
		}

        /// <summary>
        /// Builds the grid layout for one relationship type, named by the relationshiptype
        /// attribute, plus a Script element with client variables. The variables are
        /// RELATED_IT_NAME, RELATED_IS_DEPENDENT, one propsArr entry per column, an empty-row
        /// template and per-column background colors. Columns come from the same kind of union
        /// property query used by PopulateRelationshipsTable.
        /// </summary>
        [SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
        internal void GenerateRelationshipsTable(XmlDocument inDom, XmlDocument outDom)
        {
            XmlElement getItemByIdResult = CCO.XML.GetNotNullRequestItem(inDom);
            string relationshiptype = getItemByIdResult.GetAttribute("relationshiptype");
            string errorDetail = null;
            // XmlElement.GetAttribute returns an empty string for a missing attribute, so this
            // covers both a missing and a blank relationship type.
            if( string.Compare(relationshiptype, "", false, CultureInfo.InvariantCulture) == 0)
            {
                errorDetail = CCO.ErrorLookup.Lookup("GenerateRelationshipsTabbar_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorDetail, "GetItemGrid: GenerateRelationshipsTable: Wrong input parameters");
                return;
            }

            // The table and the script are added under this wrapper at the end.
            XmlElement outputRoot = MakeBordersInternal(outDom);

            XmlDocument tmpDataDom = CreateXMLDocument();

            string scriptToInsert = "";

            // Lists 0 and 1 hold only an empty option. List columns without usable values point at
            // list 0, and lists built from real data start at id 2.
            tmpDataDom.LoadXml(
              "<table delim='|' editable='true' font='Dialog-9'" +
                "    link_func='onLink' draw_grid='true' column_draggable='true' enableHtml='false'" +
                "    bgInvert='true' onXMLLoaded='onXmlLoaded'" +
                "    enterAsTab='false' thinBorder='true'" +
                "    onDoubleClick='onGridDoubleClick' onStart='onGridLoad' onEditCell='onGridCellEdit' " +
                "    onMenuInit='onPopupMenuInit'" +
                "    onMenuClick='onPopupMenuClick' onKeyPressed='onGridKeyPressed'" +
                "    multiselect='true' onClick='onGridRowSelect'>" +
              " <thead />" +
              "<columns/>" +
              "<list id='0'><listitem value='' label=''/></list>" +
              "<list id='1'><listitem value='' label=''/></list>" +
              "<menu><menuitem label='View item'/>" +
              "<menuitem label='View relationship'/>" +
              "<menuitem label='View file'/>" +
              "<menuitem label='-'/>" +
              "<menuitem label='Add new'/>" +
              "<menuitem label='Add existing'/>" +
              "<menuitem label='Delete'/>" +
              "<menuitem label='-'/>" +
              "<menuitem label='Lock'/>" +
              "<menuitem label='Unlock'/>" +
              "<menuitem label='-'/>" +
              "<menuitem label='Check Out'/>" +
              "<menuitem label='Check In'/>" +
              "</menu>" +
            "</table>");

		    XmlElement root = tmpDataDom.DocumentElement;
		    XmlNode headersList = tmpDataDom.SelectSingleNode("/table/thead");
		    XmlNode columnsList = tmpDataDom.SelectSingleNode("/table/columns");
		    // th and column are templates cloned for each header and column.
		    XmlElement th = tmpDataDom.CreateElement("th");
		    XmlElement column = tmpDataDom.CreateElement("column");
		    th.SetAttribute("align", "c");
		    
		    RelationshipTypeInfo relType = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Id, relationshiptype);
		    
		    string relTypeID = relType.Relationship_id;
		    string relatedTypeId = relType.Related_id;
		    string relatedInstanceData = relType.Related_instance_data;
		    string relatedItemtypeName = relType.Related_itemtype_name;
		    string IS_DEPENDENT = "false";

            // With a related type, its dependency flag and physical table name are read. Without
            // one, the related names are blanked so the script gets empty strings.
            if (!string.IsNullOrEmpty(relatedTypeId))
            {
                ItemTypeInfo relatedTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, relatedItemtypeName);
                IS_DEPENDENT = Conversions.ToString(relatedTypeInfo.Is_dependent ? "true" : "false");
                relatedInstanceData = InnDatabase.GetTableName(relatedInstanceData);
            }
            else
            {
                relatedTypeId = "";
                relatedInstanceData = "";
                relatedItemtypeName = "";
            }

            string grid_view = relType.Grid_view;
            if(string.IsNullOrEmpty(grid_view))
            {
                grid_view = "left";
            }
            // The related type name and dependency flag become the first two lines of the client
            // script.
            scriptToInsert = scriptToInsert + "var RELATED_IT_NAME = '" + relatedItemtypeName + "';\r\n" +
             "var RELATED_IS_DEPENDENT = " + IS_DEPENDENT + ";\r\n";
            
            // headNoDefCount is the running column order and propsArr index; colNum is the id of
            // the next generated list.
            int headNoDefCount = 0;
            int colNum = 2;
            string PRIORITY = null;
            // Same priority mapping as PopulateRelationshipsTable: "left" puts related-item
            // columns first and "intermix" interleaves them by sort order.
            switch (grid_view)
            {
                case "intermix":
                    PRIORITY  = "2";
                    break;
                case "left":
                    PRIORITY  = "3";
                    break;
                default:
                    PRIORITY = "1";
                    break;
            }

            // QUERY THE HEADERS
            InnovatorDatabase conn = null;
            InnovatorDataSet rs = null;
            string query = null;
            conn = InnDatabase;
            // lastProp builds the pipe-delimited empty row and evenDef one background color per
            // column, both starting empty and growing per column.
            string lastProp = "|";
            string evenDef = "";

            string propTableName = InnDatabase.GetTableName("Property");

            InnovatorDBCommandParameterCollection queryParams = new InnovatorDBCommandParameterCollection();

            // A related type adds a narrow, read-only lock column at order 0, with propsArr[0]
            // named 'L'.
            if (!string.IsNullOrEmpty(relatedTypeId))
            {
                // Header
                th.InnerText = "";
                // Column
                XmlElement curColumn = (XmlElement)column.CloneNode(true);

                curColumn.SetAttribute("width", "24");
                curColumn.SetAttribute("edit", "NOEDIT");
                curColumn.SetAttribute("align", "center");
                
                curColumn.SetAttribute("order", Conversions.ToString(headNoDefCount));
                headersList.AppendChild(th.CloneNode(true));
                columnsList.AppendChild(curColumn);


                curColumn = null;

                // The lock column seeds both strings: a white background and its own empty cell.
                evenDef = "#ffffff|";
                lastProp = "| |";
                headNoDefCount = headNoDefCount + 1;
                scriptToInsert = scriptToInsert + "propsArr[0]=new Object();propsArr[0].name='L';propsArr[0].DRL='L';propsArr[0].data_type='';propsArr[0].data_source='';propsArr[0].propID='';\r\n";

                queryParams.Add("@relship_id_id", InnovatorDataType.item_, relTypeID);
                queryParams.Add("@related_id_id", InnovatorDataType.item_, relatedTypeId);
                // Differs from the HTML table query: the label falls back straight to the name,
                // and column alignment is included. Dates default to the 'MM/dd/yyyy' pattern, and
                // hidden properties are filtered through the @is_hidden2 parameter.
                query = " SELECT * FROM (" +
                    "   SELECT " + InnDatabase.sqlNull() + "(label,name) header, name, id, " +
                    "     " + InnDatabase.sqlNull() + "(column_width,120) col_width, " +
                    "     " + InnDatabase.sqlNull() + "(column_alignment,'left') col_alignment, '0' is_related, " +
                    "     " + InnDatabase.sqlNull() + "(data_type,' ') d_type, " +
                    "            " + InnDatabase.sqlNull() + "(data_source,' ') d_source, is_hidden2, " +
                    "     " + InnDatabase.sqlNull() + "(sort_order,1000000) s_order, " +
                        PRIORITY + " prior1, " +
                    "     " + InnDatabase.sqlNull() + "(pattern,'MM/dd/yyyy') date_pattern" +
                    "   FROM " + propTableName +
                    "   WHERE source_id=@relship_id_id" +
                    "   UNION" +
                    "   SELECT " + InnDatabase.sqlNull() + "(label,name) header, name, id, " +
                    "     " + InnDatabase.sqlNull() + "(column_width,120) col_width, " +
                    "     " + InnDatabase.sqlNull() + "(column_alignment,'left') col_alignment, '1' is_related, " +
                    "     " + InnDatabase.sqlNull() + "(data_type,' ') d_type, " +
                    "            " + InnDatabase.sqlNull() + "(data_source,' ') d_source, is_hidden2, " +
                    "     " + InnDatabase.sqlNull() + "(sort_order,1000000) s_order, 2 prior1, " +
                    "     " + InnDatabase.sqlNull() + "(pattern,'MM/dd/yyyy') date_pattern" +
                    "   FROM " + propTableName +
                    "   WHERE source_id=@related_id_id) tmp " +
                    "   WHERE " + InnDatabase.sqlNull() + "(is_hidden2,'0')=@is_hidden2 " +
                    "   ORDER BY prior1, s_order, name";
            }
            else
            {
                queryParams.Add("@relship_id_id", InnovatorDataType.item_, relTypeID);

                query = " SELECT * FROM (" +
                    "   SELECT " + InnDatabase.sqlNull() + "(label,name) header, name, id, " +
                    "     " + InnDatabase.sqlNull() + "(column_width,120) col_width, " +
                    "     " + InnDatabase.sqlNull() + "(column_alignment,'left') col_alignment, '0' is_related, " +
                    "     " + InnDatabase.sqlNull() + "(data_type,' ') d_type, " +
                    "            " + InnDatabase.sqlNull() + "(data_source,' ') d_source, is_hidden2, " +
                    "     " + InnDatabase.sqlNull() + "(sort_order,1000000) s_order, " +
                    "     " + InnDatabase.sqlNull() + "(pattern,'MM/dd/yyyy') date_pattern" +
                    "   FROM " + propTableName +
                    "   WHERE source_id=@relship_id_id)  tmp" + 
                    "   WHERE " +
                    "" + InnDatabase.sqlNull() + "(is_hidden2,'0')=@is_hidden2 " +
                    "   ORDER BY s_order, name";
            }
            // Added after both branches because both queries filter on it.
            queryParams.Add("@is_hidden2", InnovatorDataType.boolean_, "0");

            rs = conn.ExecuteSelectCommand(query, queryParams);

            string propName = null;
            string propId = null;
            string isGenerallyDefined = null;
            string propType = null;
            string propDataSourceId = null;

            while (!rs.Eof)
            {
                propId = Conversions.ToString(rs["id"]);
                propName = Conversions.ToString(rs["name"]);
                propType = Conversions.ToString(rs["d_type"]);
                propDataSourceId = Strings.Trim(Conversions.ToString(rs["d_source"]));
                // D marks relationship properties and R related-item properties, as in the HTML
                // table.
                isGenerallyDefined = string.Compare(Conversions.ToString(rs["is_related"]), "1", false, CultureInfo.InvariantCulture) != 0 ? "D" : "R";
                // Relationship columns get #f3f3f3 and related-item columns #ffffff, so the two
                // sources are shaded differently.
                evenDef = string.Compare(Conversions.ToString(rs["is_related"]), "1", false, CultureInfo.InvariantCulture) != 0 ? evenDef + "#f3f3f3|" : evenDef + "#ffffff|";

                string colOrder = Conversions.ToString(headNoDefCount);
                // Property names, types, sources and ids are written into single-quoted script
                // literals at the column's order index.
                scriptToInsert = scriptToInsert +
                    "propsArr[" + colOrder + "]=new Object();" +
                    "propsArr[" + colOrder + "].name='" + propName + "';" +
                    "propsArr[" + colOrder + "].DRL='" + isGenerallyDefined + "';" +
                    "propsArr[" + colOrder + "].data_type='" + propType + "';" +
                    "propsArr[" + colOrder + "].data_source='" + propDataSourceId + "';" +
                    "propsArr[" + colOrder + "].propID='" + propId + "';\r\n";

                th.InnerText = Conversions.ToString(rs["header"]);
                XmlElement curColumn = (XmlElement)column.CloneNode(true);
                curColumn.SetAttribute("edit", "FIELD");
                curColumn.SetAttribute("order", colOrder);
                curColumn.SetAttribute("width", Conversions.ToString(rs["col_width"]));
                curColumn.SetAttribute("align", Conversions.ToString(rs["col_alignment"]));
                lastProp = lastProp + " |";

                // Integer and decimal columns sort numerically with format "#####", float with
                // "###.##", and date columns sort as dates using the property's pattern. Color
                // columns turn off bgInvert; list-like columns become combos.
                if (string.Compare(propType, "integer", false, CultureInfo.InvariantCulture) == 0 ||
                    string.Compare(propType, "decimal", false, CultureInfo.InvariantCulture) == 0)
                {
                    curColumn.SetAttribute("sort", "NUMERIC");
                    curColumn.SetAttribute("inputformat", "#####");
                    curColumn.SetAttribute("locale", "enUS");
                }
                else if (string.Compare(propType, "float", false, CultureInfo.InvariantCulture) == 0)
                {
                    curColumn.SetAttribute("sort", "NUMERIC");
                    curColumn.SetAttribute("inputformat", "###.##");
                    curColumn.SetAttribute("locale", "enUS");
                }
                else if (string.Compare(propType, "date", false, CultureInfo.InvariantCulture) == 0)
                {
                    curColumn.SetAttribute("sort", "DATE");
                    curColumn.SetAttribute("inputformat", Conversions.ToString(rs["date_pattern"]));
                    curColumn.SetAttribute("locale", "enUS");
                }
                else if (string.Compare(propType, "color", false, CultureInfo.InvariantCulture) == 0)
                {
                    curColumn.SetAttribute("bgInvert", "false");
                }
                else if (string.Compare(propType, "list", false, CultureInfo.InvariantCulture) == 0 ||
                    string.Compare(propType, "color list", false, CultureInfo.InvariantCulture) == 0 ||
                    string.Compare(propType, "filter list", false, CultureInfo.InvariantCulture) == 0)
                {
                    if (string.Compare(propType, "color list", false, CultureInfo.InvariantCulture) == 0)
                    {
                        curColumn.SetAttribute("bgInvert", "false");
                    }
                    // A list column without a data source, or whose list gives no XML, uses the
                    // shared empty list 0.
                    if (string.IsNullOrEmpty(propDataSourceId))
                    {
                        curColumn.SetAttribute("edit", "COMBO:0");
                    }
                    else
                    {
                        XmlElement listXml = CCO.Cache.GetListFromCache(propDataSourceId, CriteriaType.Id).ToXml(tmpDataDom);
                        if (listXml == null)
                        {
                            curColumn.SetAttribute("edit", "COMBO:0");
                        }
                        else
                        {
                            // A real list gets its own `<list>` element, numbered colNum and
                            // starting with an empty option; colNum then moves on for the next
                            // list.
                            curColumn.SetAttribute("edit", "COMBO:" + Conversions.ToString(colNum));
                            XmlNodeList listValueNodes = listXml.SelectNodes("Value");
                            XmlElement listNd = tmpDataDom.CreateElement("list");
                            listNd.SetAttribute("id", Conversions.ToString(colNum));
                            XmlElement listItem = tmpDataDom.CreateElement("listitem");
                            listItem.SetAttribute("value", "");
                            listItem.SetAttribute("label", "");
                            listNd.AppendChild(listItem.CloneNode(true));
                            foreach (XmlElement valueNd in listValueNodes)
                            {
                                string value = valueNd.GetAttribute("value");
                                string label = valueNd.GetAttribute("label");
                                if (string.Compare(label, "", false, CultureInfo.InvariantCulture) == 0)
                                {
                                    label = value;
                                }
                                listItem.SetAttribute("value", value);
                                listItem.SetAttribute("label", label);
                                listNd.AppendChild(listItem.CloneNode(true));
                            }
                            root.AppendChild(listNd);
                            colNum = colNum + 1;
                        }
                    }
                }
                headersList.AppendChild(th.CloneNode(true));
                columnsList.AppendChild(curColumn);
                headNoDefCount = headNoDefCount + 1;
                rs.MoveNext();
            }

            // With no columns at all, evenDef would be empty, and the Left call below would be
            // asked for length -1. A single space keeps that length at zero.
            if (string.Compare(evenDef, "", false, CultureInfo.InvariantCulture) == 0)
            {
                evenDef = " ";
            }
            // The trailing pipe is dropped before the colors are split. "#ffffff|#f3f3f3|" becomes
            // "#ffffff|#f3f3f3", which splits into two colors.
            scriptToInsert = scriptToInsert + "EMPTYROW_const='" + lastProp + "';\r\nBGCOLOR_const='" + Strings.Left(evenDef, Strings.Len(evenDef) - 1) + "'.split('|');";

            // The grid table is imported first and the script follows it under the wrapper.
            XmlElement scriptNd = outDom.CreateElement("Script");
            scriptNd.InnerText = scriptToInsert;
            outputRoot.AppendChild(outDom.ImportNode(tmpDataDom.DocumentElement, true));
            outputRoot.AppendChild(scriptNd);
		}

        /// <summary>
        /// Loads a Grid definition by id, with its method, columns, column events and grid events.
        /// It writes a `&lt;grid&gt;` result holding the Grid item XML, an `&lt;xslt&gt;`
        /// stylesheet that turns item data into grid rows, `&lt;columns&gt;` metadata per grid
        /// column and `&lt;lists&gt;` with the list values used by combo columns. Column order in
        /// every part follows the order of the Grid Column items in the response.
        /// </summary>
        internal void GetConfigurableGridMetadata(XmlDocument inDom, XmlDocument outDom)
        {
            // Only the first Grid Item anywhere in the request is used; without one, a fault is
            // returned.
            XmlElement gridXml = (XmlElement)inDom.SelectSingleNode("//Item[@type='Grid']");
            if (gridXml == null)
            {
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Criteria is not specified");
                return;
            }

            string gridId = CCO.XML.GetNotEmptyId(gridXml);

            XmlDocument grdRequestDom = XML.CreateNewXMLDocument();
            XmlDocument grdResultDom = XML.CreateNewXMLDocument();
            IOMConnection conn = new IOMConnection(CCO);
            Innovator i = new Innovator(conn);

            string getGridQuery = "<Item type='Grid' action='get' select='name,query,method,merge_path'>" +
                    "<id>{0}</id>" +
                    "<method><Item type='Method' action='get' select='method_type' isCriteria='0'/></method>" +
                    "<Relationships>" +
                        "<Item type='Grid Column' action='get' " +
                        "select='visible,label,width,align,xpath,property,starts_nested_row,datatype,sort,select_query,select_method,source_form,sort_order' isCriteria='0'>" +
                        "<Relationships>" +
                        "<Item type='Column Event' action='get' select='grid_event,related_id,sort_order' isCriteria='0'>" +
                        "<related_id><Item type='Method' select='method_code' isCriteria='0'/></related_id></Item>" +
                        "</Relationships>" +
                        "</Item>" +
                        "<Item type='Configurable Grid Event' action='get' select='grid_event,related_id,sort_order' isCriteria='0'>" +
                        "<related_id><Item type='Method' select='method_code' isCriteria='0'/></related_id></Item>" +
                    "</Relationships>" +
                "</Item>";

            // The grid id is placed into the id element of the template, the only {0} slot.
            getGridQuery = string.Format(CultureInfo.InvariantCulture, getGridQuery, gridId);

            grdRequestDom.LoadXml(getGridQuery);
            CCO.GetItem.GetItemInternal(grdRequestDom, grdResultDom);
            // Any fault is passed through. A fault whose code is zero is given the general server
            // fault code, so the caller still sees a failure.
            if (XML.HasAnyFault(grdResultDom))
            {
                XML.CopyXmlDocument(outDom, grdResultDom);
                if (XML.HasZeroFault(outDom))
                {
                    XML.SetFaultCode(outDom, FaultCodes.Aras_GeneralServerFault);
                }
                return;
            }

            gridXml = CCO.XML.GetNotNullResponseItem(grdResultDom);

            string gridMethod = XML.GetNodeElement(gridXml, "method");
            string gridQuery = XML.GetNodeElement(gridXml, "query");
            // A Grid must have a query or a method; with neither, a fault is returned.
            if ((gridMethod == null || gridMethod.Length == 0) && (gridQuery == null || gridQuery.Length == 0))
            {
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Neither query nor method is specified for the Grid");
                return;
            }

            // The full Grid item response is embedded first, so the caller receives the definition
            // next to the generated parts.
            StringBuilder gridColXml = new StringBuilder();
            gridColXml.Append("<grid>");
            gridColXml.Append(gridXml.OuterXml);
            gridColXml.Append("</grid>");

            var gridCols = gridXml.SelectNodes("Relationships/Item[@type='Grid Column']");
            StringBuilder levelsStr = new StringBuilder();
            StringBuilder listValXml = new StringBuilder();
            StringBuilder listValues = new StringBuilder();
            StringBuilder headers = new StringBuilder();
            StringBuilder columns = new StringBuilder();
            int gridColsCount = gridCols.Count;
            // colProps is only filled for "default" columns whose property resolves; other slots
            // stay null and later get only an xpath in the metadata.
            PropertyInfo[] colProps = new PropertyInfo[gridColsCount];
            string[] colXPaths = new string[gridColsCount];
            // curXPath grows by one segment each time a column starts a nested row. actualLevels
            // counts the columns of the current level, and levelsStr records each finished level
            // as "n|".
            string curXPath = "";
            int actualLevels = 0;
            Regex xmlTypeRe = new Regex(@"^@type=['""]([\w ]+)['""]$");

            for (int curColInd = 0; curColInd <= gridColsCount - 1; curColInd++)
            {
                XmlElement curXMLItem = (XmlElement)(gridCols.Item(curColInd));
                string curLabel = XML.GetNodeElement(curXMLItem, "label");
                string curXPathTail = XML.GetNodeElement(curXMLItem, "xpath");
                string curPropName = XML.GetNodeElement(curXMLItem, "property");
                string curStopLevel = XML.GetNodeElement(curXMLItem, "starts_nested_row");
                // A nested-row column moves the base path down and keeps "." as its own tail. The
                // count of the level just ended is recorded, except at the first column.
                if (string.Compare(curStopLevel, "1", false, CultureInfo.InvariantCulture) == 0)
                {
                    curXPath = curXPath + curXPathTail + "/";
                    curXPathTail = ".";
                    if (curColInd > 0)
                    {
                        levelsStr.Append(actualLevels);
                        levelsStr.Append("|");
                        actualLevels = 0;
                    }
                }
                actualLevels = actualLevels + 1;
                // With base "Relationships/Item/" and tail ".", the path becomes
                // "Relationships/Item/." and is trimmed to "Relationships/Item". With tail
                // "related_id/Item" it becomes "Relationships/Item/related_id/Item".
                string colXPath = curXPath + curXPathTail;
                if (colXPath.EndsWith("/.", StringComparison.Ordinal))
                {
                    colXPath = colXPath.Substring(0, colXPath.Length - 2);
                }
                // Double quotes become single quotes because the path is later embedded in
                // double-quoted attributes.
                colXPath = colXPath.Replace("/./", "/").Replace(@"""", @"'");
                colXPaths[curColInd] = colXPath;
                string gridColumnEditBehavior = null;

                string gridValueList = "";
                bool hasListValues = false;
                // System properties that cannot be updated are always read-only, whatever their
                // data type.
                if (PropertyInfo.IsPropertyNotUpdatable(curPropName) == true)
                {
                    gridColumnEditBehavior = "NOEDIT";
                }
                else
                {
                    string gridColDataType = XML.GetNodeElement(curXMLItem, "datatype");
                    // For "default" columns, the item type is taken from the last [@type='Name']
                    // predicate of the column path, scanning predicates from the right. With
                    // "Item[@type='Part'][1]", "1" is tried first. Because the character before it
                    // is ']', the scan then moves left to "@type='Part'" and finds Part.
                    if (string.Compare(gridColDataType, "default", false, CultureInfo.InvariantCulture) == 0)
                    {
                        bool found = false;
                        // Only paths ending in a predicate are scanned; any other path leaves
                        // found false and the column read-only.
                        bool loopAgain = colXPath.EndsWith("]", StringComparison.Ordinal);
                        string itemTypeName = string.Empty;
                        if (loopAgain)
                        {
                            int start = colXPath.Length;
                            while (loopAgain && !found)
                            {
                                int end = start - 1;
                                int currentStart = end;
                                int currentEnd = 0;
                                // Steps left to the nearest '[' that has no ']' between it and the
                                // current position, so a bracket inside a nested predicate does
                                // not end the search.
                                do
                                {
                                    int searchIndex = currentStart - 1;
                                    currentStart = colXPath.LastIndexOf("[", searchIndex, StringComparison.Ordinal);
                                    currentEnd = colXPath.LastIndexOf("]", searchIndex, StringComparison.Ordinal);
                                }
                                while (currentEnd > currentStart);
                                start = currentStart;
                                if (start < 1)
                                {
                                    loopAgain = false;
                                }
                                else
                                {
                                    // The text between the brackets is matched against the
                                    // whole-predicate pattern @type='...' or @type="...", whose
                                    // name may hold only word characters and spaces.
                                    string singleXPath = checked(colXPath.Substring(start + 1, end - 1 - start));
                                    var resultMatch = xmlTypeRe.Matches(singleXPath);
                                    found = resultMatch.Count == 1;
                                    if (found)
                                    {
                                        Match mch = resultMatch[0];
                                        
                                        itemTypeName = mch.Groups[1].Value;
                                    }
                                    else
                                    {
                                        // check the previous [] operator to see if it is well-formed
                                        char startChar = colXPath[checked(start - 1)];
                                        // If the predicate is not a type test, scanning continues
                                        // only when another predicate directly precedes it.
                                        loopAgain = string.Compare(startChar.ToString(), "]", false, CultureInfo.InvariantCulture) == 0;
                                    }
                                }
                            }
                        }

                        ItemTypeInfo itemType = null;
                        PropertyInfo curProp = null;
                        if (found)
                        {
                            // The type name and then the property must both resolve; if either
                            // fails, the column is read-only.
                            itemType = CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Name, itemTypeName);
                            found = (itemType != null);
                            if (found)
                            {
                                curProp = CCO.Cache.GetPropertyInfoFromCache(itemType.Id, curPropName);
                                found = (curProp != null);
                            }
                        }

                        if (found)
                        {
                            InnovatorDataType colDataType = curProp.Data_type;
                            colProps[curColInd] = curProp;
                            // Federated, foreign and sequence properties are read-only. List types
                            // become combos numbered by column index, or MV_LIST for multi-value
                            // lists. Dates and numbers are editable with sort, format and locale
                            // settings, and item properties pointing at the File type get the
                            // "File" edit mode.
                            switch (colDataType)
                            {
                                case InnovatorDataType.federated_:
                                case InnovatorDataType.foreign_:
                                case InnovatorDataType.sequence_:
                                    gridColumnEditBehavior = "NOEDIT";
                                    break;

                                // The list XML goes into listValXml under the column index, and
                                // the raw list items go into listValues through AppendListValues.
                                case InnovatorDataType.color_list_:
                                case InnovatorDataType.list_:
                                case InnovatorDataType.mv_list_:
                                case InnovatorDataType.filter_list_:
                                    listValXml.Append("<list id='");
                                    listValXml.Append(curColInd);
                                    listValXml.Append("'>");
                                    AppendListValues(listValXml, listValues, curProp);
                                    listValXml.Append("</list>");
                                    gridColumnEditBehavior = "COMBO:" + curColInd.ToString(CultureInfo.InvariantCulture);
                                    if (colDataType == InnovatorDataType.mv_list_)
                                    {
                                        gridColumnEditBehavior = "MV_LIST:" + curColInd.ToString(CultureInfo.InvariantCulture);
                                    }
                                    hasListValues = true;
                                    break;
                                // The date input format is the session's UI pattern for the
                                // property's pattern, and the locale is the current session
                                // locale, both attribute-escaped.
                                case InnovatorDataType.date_:
                                    gridValueList = " sort='DATE' inputformat='" + 
                                        CCO.XML.EscapeXmlAttribute(i.getI18NSessionContext().GetUIDatePattern(curProp.Pattern)) +
                                        "' locale='" + CCO.XML.EscapeXmlAttribute(I18nSessionContext.Current.GetLocale()) + "'";
                                    gridColumnEditBehavior = "FIELD";

                                    break;
                                case InnovatorDataType.decimal_:
                                case InnovatorDataType.float_:
                                case InnovatorDataType.integer_:
                                    gridValueList = " sort='NUMERIC' locale='" + CCO.XML.EscapeXmlAttribute(I18nSessionContext.Current.GetLocale()) + "'";
                                    gridColumnEditBehavior = "FIELD";

                                    break;
                                case InnovatorDataType.item_:
                                    ItemTypeInfo curTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, curProp.Data_source);
                                    if (curTypeInfo != null && curTypeInfo.Name == "File")
                                    {
                                        gridColumnEditBehavior = "File";
                                    }
                                    else
                                    {
                                        gridColumnEditBehavior = "FIELD";
                                    }
                                    break;
                                default:
                                    gridColumnEditBehavior = "FIELD";
                                    break;
                            }

                            // These data types have " [...]" appended to their header label.
                            switch (colDataType)
                            {
                                case InnovatorDataType.item_:
                                case InnovatorDataType.date_:
                                case InnovatorDataType.color_:
                                case InnovatorDataType.image_:
                                case InnovatorDataType.text_:
                                case InnovatorDataType.formatted_text_:
                                    curLabel = curLabel + " [...]";
                                    break;
                                default:
                                    break;
                            }
                        }
                        else
                        {
                            gridColumnEditBehavior = "NOEDIT";
                        }
                    }
                    else if (string.Compare(gridColDataType, "federated", false, CultureInfo.InvariantCulture) == 0)
                    {
                        // A federated grid column is read-only without any property lookup.
                        gridColumnEditBehavior = "NOEDIT";
                    }
                    else
                    {
                        // Any other explicit datatype is editable; the multi and select kinds also
                        // get the " [...]" label suffix.
                        gridColumnEditBehavior = "FIELD";
                        if (string.Compare(gridColDataType, "unbound_multi", false, CultureInfo.InvariantCulture) == 0 ||
                            string.Compare(gridColDataType, "bound_multi", false, CultureInfo.InvariantCulture) == 0 ||
                            string.Compare(gridColDataType, "bound_select", false, CultureInfo.InvariantCulture) == 0)
                        {
                            curLabel = curLabel + " [...]";
                        }
                    }
                }
                // Every editable column without real list values still gets an empty `<list>` with
                // its column index.
                if (!hasListValues && string.Compare(gridColumnEditBehavior, "FIELD", false, CultureInfo.InvariantCulture) == 0)
                {
                    listValXml.Append("<list id='");
                    listValXml.Append(curColInd);
                    listValXml.Append("'/>");
                }
                headers.Append("<th align='c'>");
                headers.Append(CCO.XML.EscapeXmlAttribute(curLabel));
                headers.Append("</th>");

                string colAlign = XML.GetNodeElement(curXMLItem, "align");
                string colVisible = XML.GetNodeElement(curXMLItem, "visible"); 
                // A column flagged invisible is given width 0 and is also made non-resizable
                // below.
                string colHidden = XML.GetNodeElement(curXMLItem, "width");
                if (string.Compare(colVisible, "0", false, CultureInfo.InvariantCulture) == 0)
                {
                    colHidden = "0";
                }

                columns.Append("<column order='");
                columns.Append(curColInd);
                columns.Append("' width='");
                columns.Append(colHidden);
                columns.Append("' ");
                if (string.Compare(colVisible, "0", false, CultureInfo.InvariantCulture) == 0)
                {
                    columns.Append("resizable='false' ");
                }
                columns.Append("align='");
                columns.Append(colAlign);
                columns.Append("' edit='");
                columns.Append(gridColumnEditBehavior);
                columns.Append("'");
                columns.Append(gridValueList);
                columns.Append("/>");
            }

            // Closes the last level, whose count was never written inside the loop; the final
            // trailing pipe is then removed. Columns c0 c1 c2* c3, where c2 starts a nested row,
            // give "2|2".
            if (actualLevels > 0)
            {
                levelsStr.Append(actualLevels);
                levelsStr.Append("|");
            }
            if (levelsStr.Length > 0)
            {
                levelsStr.Remove(checked(levelsStr.Length - 1), 1);
            }

            // Filters out nodes that are, or sit inside, an Item marked for delete or purge. It is
            // appended to the row-producing for-each selections and to multi-value column
            // selections.
            string firstGridColDefaultVal = "[not(ancestor-or-self::Item[@action='delete' or " +
                "@action='purge'])]";

            gridColXml.Append("<xslt>");
            gridColXml.Append("<xsl:stylesheet version='1.0' " +
                "xmlns:xsl='http://www.w3.org/1999/XSL/Transform' " +
                "xmlns:msxsl='urn:schemas-microsoft-com:xslt' " +
                "xmlns:aras='http://www.vendor.example' xmlns:specialns='specialurl'>");
            // The placeholder elements emitted here and in the column cells are written as-is and
            // are not filled in by this method.
            gridColXml.Append("<cssfunctions_placeholder/>");
            gridColXml.Append("<xsl:output method='xml' version='1.0' omit-xml-declaration='yes' encoding='UTF-8'/>");
            // calcXPath builds the path from targetNd down to currentNd. It recurses up through
            // parents while targetNd still has more descendants than the current node. On the way
            // back it emits "/name" per step, adding [@type='...'] and [@id='...'] for Item
            // elements.
            gridColXml.Append("<xsl:template name='calcXPath'>" +
                "<xsl:param name='targetNd'/>" +
                "<xsl:param name='currentNd'/>" +
                "<xsl:call-template name='calcXPath_step2'>" +
                "<xsl:with-param name='targetCount' select='count($targetNd//*)' />" +
                "<xsl:with-param name='currentNd' select='$currentNd' />" +
                "</xsl:call-template>" +
                "</xsl:template>" +
                "<xsl:template name='calcXPath_step2'>" +
                "<xsl:param name='targetCount'/>" +
                "<xsl:param name='currentNd'/>" +
                "<xsl:if test='$targetCount &gt; count($currentNd//*)'>" +
                "<xsl:call-template name='calcXPath_step2'>" +
                "<xsl:with-param name='targetCount' select='$targetCount'/>" +
                "<xsl:with-param name='currentNd' select='$currentNd/..'/>" +
                "</xsl:call-template>" +
                "/<xsl:value-of select='local-name($currentNd)'/>" +
                "<xsl:if test=\"local-name($currentNd)='Item'\">" +
                "<xsl:if test='$currentNd/@type'>" +
                "[@type='<xsl:value-of select='$currentNd/@type'/>']" +
                "</xsl:if>[@id='<xsl:value-of select='$currentNd/@id'/>']" +
                "</xsl:if></xsl:if></xsl:template>");
            // The root template writes the table shell with the levels string, headers, columns
            // and lists, then hands the data to the TableContent template.
            gridColXml.Append("<xsl:template match='*'>" +
                "<table delim='|' editable='true' levels='");
            gridColXml.Append(levelsStr.ToString());
            gridColXml.Append("' font='Dialog-9' " +
                "enableHTML='false' draw_grid='true' " +
                "multiselect='true' " +
                "column_draggable='false' enterAsTab='false' bgInvert='true'>" +
                "<thead>");
            gridColXml.Append(headers.ToString());
            gridColXml.Append("</thead>" +
                "<columns>");
            gridColXml.Append(columns.ToString());
            gridColXml.Append("</columns>");
            gridColXml.Append(listValXml.ToString());
            gridColXml.Append("<xsl:apply-templates select='self::*' mode='TableContent'/>" +
                "</table>" +
                "</xsl:template>" +
                "<xsl:template match='*' mode='TableContent'>" +
                "<xsl:for-each select=\"Item");
            gridColXml.Append("[@type='{$RootItemTypeName}']");
            gridColXml.Append(firstGridColDefaultVal);
            // id0 holds the root row's identifying step, like Item[@type='Part'][@id='1'], and
            // pNd0 holds its node, the anchor for the first nested level.
            gridColXml.Append("\">" +
                "<xsl:variable name='id0'>Item[@type='<xsl:value-of select='@type'/>']" +
                "[@id='<xsl:value-of select='@id'/>']</xsl:variable>" +
                "<xsl:variable name='pNd0' select='.'/>");

            // If the first column does not start a nested row, the root row's `<Item>` is opened
            // here; otherwise the nested branch below opens it.
            if (gridColsCount > 0 && string.Compare(XML.GetNodeElement((XmlElement)gridCols.Item(0), "starts_nested_row"), "1", false, CultureInfo.InvariantCulture) != 0)
            {
                gridColXml.Append("<Item><xsl:attribute name='id'><xsl:value-of select='$id0'/>" +
                    "</xsl:attribute>");
            }


            // nestCntr numbers the nesting levels; each level N gets variables tN, pNdN and idN
            // and one more open for-each that is closed after the loop.
            int nestCntr = 0;
            for (int gridColExlcXpthsCntr = 0; gridColExlcXpthsCntr <= gridColsCount - 1; gridColExlcXpthsCntr++)
            {
                XmlElement curGridColmn = (XmlElement)gridCols.Item(gridColExlcXpthsCntr);
                string curGridColmnXpth = XML.GetNodeElement(curGridColmn, "xpath");
                string curGridColmnProp = XML.GetNodeElement(curGridColmn, "property");
                string gridColDType = XML.GetNodeElement(curGridColmn, "datatype");
                string curStopLvl = XML.GetNodeElement(curGridColmn, "starts_nested_row");
                string curVarName = "tt" + gridColExlcXpthsCntr.ToString(CultureInfo.InvariantCulture);
                if (string.Compare(curStopLvl, "1", false, CultureInfo.InvariantCulture) == 0)
                {
                    nestCntr = nestCntr + 1;
                    string numStr = nestCntr.ToString(CultureInfo.InvariantCulture);
                    string curIdVarName = "id" + numStr;
                    string curPrntNdVarName = "pNd" + numStr;
                    string prevIdVarName = "id" + (nestCntr - 1).ToString(CultureInfo.InvariantCulture);
                    string prevPrntNdVarName = "pNd" + (nestCntr - 1).ToString(CultureInfo.InvariantCulture);
                    string nestPrntVarName = "t" + numStr;
                    // A new level first closes the row Item opened for the previous level.
                    if (gridColExlcXpthsCntr > 0)
                    {
                        gridColXml.Append("</Item>");
                    }
                    // Iterates the level's path with the delete/purge filter; tN is the path from
                    // the previous level's node down to this one.
                    gridColXml.Append("<xsl:for-each select=\"");
                    gridColXml.Append(CCO.XML.EscapeXmlAttribute(curGridColmnXpth));
                    gridColXml.Append(firstGridColDefaultVal);
                    // idN joins the previous id with tN. For example,
                    // "Item[@type='Part'][@id='1']" plus "/Relationships/Item[@type='Part
                    // BOM'][@id='2']" identifies the nested row.
                    gridColXml.Append("\">" +
                        "<xsl:variable name='");
                    gridColXml.Append(nestPrntVarName);
                    gridColXml.Append("'>" +
                        "<xsl:call-template name='calcXPath'>" +
                        "<xsl:with-param name='targetNd' select='$");
                    gridColXml.Append(prevPrntNdVarName);
                    gridColXml.Append("'/>" +
                        "<xsl:with-param name='currentNd' select='.'/>" +
                        "</xsl:call-template>" +
                        "</xsl:variable>" +
                        "<xsl:variable name='");
                    gridColXml.Append(curPrntNdVarName);
                    gridColXml.Append("' select='.'/>" +
                        "<xsl:variable name='");
                    gridColXml.Append(curIdVarName);
                    gridColXml.Append("'><xsl:value-of select='$");
                    gridColXml.Append(prevIdVarName);
                    gridColXml.Append("'/><xsl:value-of select='$");
                    gridColXml.Append(nestPrntVarName);
                    gridColXml.Append("'/></xsl:variable>" +
                        "<Item><xsl:attribute name='id'>" +
                        "<xsl:value-of select='$");
                    gridColXml.Append(curIdVarName);
                    gridColXml.Append("'/></xsl:attribute>");
                    // Nested rows record their parent's id in pid; the first column's level has no
                    // parent.
                    if (gridColExlcXpthsCntr > 0)
                    {
                        gridColXml.Append("<xsl:attribute name='pid'><xsl:value-of select='$");
                        gridColXml.Append(prevIdVarName);
                        gridColXml.Append("'/></xsl:attribute>");
                    }
                    // Inside the new for-each, the column's own path is relative to the current
                    // node.
                    curGridColmnXpth = ".";
                }

                // The escaped path without the property goes to the item-CSS placeholder; the path
                // with the property feeds the cell variable.
                string curGridColmnXpth__XMLEsc = CCO.XML.EscapeXmlAttribute(curGridColmnXpth);
                curGridColmnXpth = curGridColmnXpth + "/" + curGridColmnProp;
                
                PropertyInfo curProp = null;
                InnovatorDataType curDataType = InnovatorDataType.undefined;
                if(string.Compare(gridColDType, "default", false, CultureInfo.InvariantCulture) == 0)
                {
                    curProp = colProps[gridColExlcXpthsCntr];
                    if(curProp != null)
                    {
                        curDataType = curProp.Data_type;
                    }
                }

                // The cell variable ttN selects the column's nodes; multi-value columns also drop
                // nodes inside deleted or purged items.
                gridColXml.Append("<xsl:variable name='");
                gridColXml.Append(curVarName);
                gridColXml.Append("' select=\"");
                gridColXml.Append(CCO.XML.EscapeXmlAttribute(curGridColmnXpth));
                if(string.Compare(gridColDType, "bound_multi", false, CultureInfo.InvariantCulture) == 0 ||
                    string.Compare(gridColDType, "unbound_multi", false, CultureInfo.InvariantCulture) == 0)
                {                                
                    gridColXml.Append(firstGridColDefaultVal);
                }
                gridColXml.Append("\"/>");

                // The css attribute is written only when the item CSS text mentions "." plus the
                // property name. Its value is the property's CSS variable without its first and
                // last characters.
                gridColXml.Append("<prop>");
                gridColXml.Append("<xsl:variable name=\"item-CSS\"> <itemcss_placeholder xpath=\"");
                gridColXml.Append(curGridColmnXpth__XMLEsc);
                gridColXml.Append("\"/></xsl:variable>");
                gridColXml.Append("<xsl:if test=\"contains(string($item-CSS), '.");
                gridColXml.Append(curGridColmnProp);
                gridColXml.Append("')\"><propcss_placeholder name=\"");
                gridColXml.Append(curGridColmnProp);
                gridColXml.Append("\"/><xsl:attribute name=\"css\"><xsl:value-of select=\"substring($");
                gridColXml.Append(curGridColmnProp);
                gridColXml.Append("CSS, 2, string-length($");
                gridColXml.Append(curGridColmnProp);
                gridColXml.Append("CSS) - 2)\" /></xsl:attribute></xsl:if>");

                // Every column except a default boolean wraps its value in a choose. No nodes
                // gives is_null='true'. More than one node either joins values with line feeds for
                // multi types or writes a fixed message, and one node renders the value.
                bool useChoose = string.Compare(gridColDType, "default", false, CultureInfo.InvariantCulture) != 0 ||
                    curDataType != InnovatorDataType.boolean_;
                if (useChoose)
                {
                    gridColXml.Append("<xsl:choose><xsl:when test='not($");
                    gridColXml.Append(curVarName);
                    gridColXml.Append(")'>" +
                    		      "<xsl:attribute name='is_null'>true</xsl:attribute>" +
                    		      "</xsl:when>" +
                    		      "<xsl:when test='count($");
                    gridColXml.Append(curVarName);
                    gridColXml.Append(") &gt; 1'>");
                    if (string.Compare(gridColDType, "bound_multi", false, CultureInfo.InvariantCulture) == 0 ||
                        string.Compare(gridColDType, "unbound_multi", false, CultureInfo.InvariantCulture) == 0)
                    {
                        // Each value after the first is preceded by "&" output unescaped followed
                        // by "#xA;", which forms a numeric line-feed reference in the output text.
                        gridColXml.Append("<xsl:for-each select='$");
                        gridColXml.Append(curVarName);
                        gridColXml.Append("'><xsl:if test='position() != 1'><xsl:text disable-output-escaping='yes'>&amp;</xsl:text>#xA;</xsl:if><xsl:value-of select='.' /></xsl:for-each>");
                    }
                    else
                    {
                        gridColXml.Append("More than one node found-definition invalid");
                    }
                    gridColXml.Append("</xsl:when>" +
                    		      "<xsl:otherwise>");
                }

                // Default booleans emit checkbox markup as escaped text with the value as state,
                // or 0 when the node is missing.
                if (string.Compare(gridColDType, "default", false, CultureInfo.InvariantCulture) ==0 &&
                    curDataType == InnovatorDataType.boolean_)
                {
                    gridColXml.Append("&lt;checkbox state=\"<xsl:choose><xsl:when test='$");
                    gridColXml.Append(curVarName);
                    gridColXml.Append("'><xsl:value-of select='$");
                    gridColXml.Append(curVarName);
                    gridColXml.Append("'/></xsl:when><xsl:otherwise>0</xsl:otherwise></xsl:choose>\"/&gt;");
                }
                else if (string.Compare(gridColDType, "default", false, CultureInfo.InvariantCulture) ==0 && 
                         curDataType == InnovatorDataType.image_)
                {
                    // Default image columns emit escaped img markup around the value.
                    gridColXml.Append("&lt;img src=\"<xsl:value-of select='$");
                    gridColXml.Append(curVarName);
                    gridColXml.Append("'/>\"/&gt;");
                }
                else if (string.Compare(gridColDType, "default", false, CultureInfo.InvariantCulture) ==0 && 
                         curDataType == InnovatorDataType.item_)
                {
                    // Default item columns get a link attribute "'TypeName','id'" unless marked
                    // discover_only. The id is the text value when there is no nested Item,
                    // otherwise the nested Item's id. The cell text is the keyed_name attribute.
                    ItemTypeInfo itemDataSource = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, curProp.Data_source);
                    string pxpath = CCO.XML.EscapeXmlAttribute(curGridColmnXpth);
                    gridColXml.Append("<xsl:if test=\"not(");
                    gridColXml.Append(pxpath);
                    gridColXml.Append("/@discover_only='1' or ");
                    gridColXml.Append(pxpath);
                    gridColXml.Append("/Item/@discover_only='1')\">\n");
                    gridColXml.Append("  <xsl:attribute name=\"link\">\n");
                    gridColXml.Append("    <xsl:if test=\"not(");
                    gridColXml.Append(pxpath);
                    gridColXml.Append("/Item) and ");
                    gridColXml.Append(pxpath);
                    gridColXml.Append("!=''\">\n");
                    gridColXml.Append("      <xsl:text>'</xsl:text>\n");
                    gridColXml.Append("      <xsl:value-of select=\"'" + itemDataSource.Name + "'\"/>\n");
                    gridColXml.Append("      <xsl:text>','</xsl:text>\n");
                    gridColXml.Append("      <xsl:value-of select=\"" + pxpath +"\"/>\n");
                    gridColXml.Append("      <xsl:text>'</xsl:text>\n");
                    gridColXml.Append("    </xsl:if>\n");
                    gridColXml.Append("    <xsl:if test=\"" + pxpath + "/Item\">\n");
                    gridColXml.Append("      <xsl:text>'</xsl:text>\n");
                    gridColXml.Append("      <xsl:value-of select=\"'" + itemDataSource.Name + "'\"/>\n");
                    gridColXml.Append("      <xsl:text>','</xsl:text>\n");
                    gridColXml.Append("      <xsl:value-of select=\"" + pxpath + "/Item/@id\"/>\n");
                    gridColXml.Append("      <xsl:text>'</xsl:text>\n");
                    gridColXml.Append("    </xsl:if>\n");
                    gridColXml.Append("  </xsl:attribute>\n");
                    gridColXml.Append("</xsl:if>");
                    gridColXml.Append("<xsl:value-of select='$");
                    gridColXml.Append(curVarName);
                    gridColXml.Append("/@keyed_name'/>");
                }
                else if (string.Compare(gridColDType, "default", false, CultureInfo.InvariantCulture) ==0 && 
                         curDataType == InnovatorDataType.md5_)
                {
                    // md5 values are never shown; the cell always reads "***".
                    gridColXml.Append("***");
                }
                else if (string.Compare(gridColDType, "default", false, CultureInfo.InvariantCulture) ==0 && 
                         (curDataType == InnovatorDataType.color_list_ || curDataType ==InnovatorDataType.color_))
                {
                    // Color columns use the value both as background color and as text.
                    gridColXml.Append("<xsl:attribute name='bgColor'><xsl:value-of select='$");
                    gridColXml.Append(curVarName);
                    gridColXml.Append("'/></xsl:attribute>");
                    gridColXml.Append("<xsl:value-of select='$");
                    gridColXml.Append(curVarName);
                    gridColXml.Append("'/>");
                }
                else
                {
                    gridColXml.Append("<xsl:value-of select='$");
                    gridColXml.Append(curVarName);
                    gridColXml.Append("'/>");
                }
                if (useChoose)
                {
                    gridColXml.Append("</xsl:otherwise></xsl:choose>");
                }
                gridColXml.Append("</prop>");
            }
            // Closes the last row Item, then one for-each per nested level, then the root
            // for-each, template, stylesheet and xslt element.
            gridColXml.Append("</Item>");
            for (int nstCntr = 0; nstCntr <= nestCntr - 1; nstCntr = nstCntr + 1)
            {
                gridColXml.Append("</xsl:for-each>");
            }
            gridColXml.Append("</xsl:for-each></xsl:template></xsl:stylesheet></xslt>");

            // One column element per grid column, in the same order as the headers. Columns
            // without a resolved property carry only their xpath.
            gridColXml.Append("<columns>");
            for (int x = 0; x <= gridColsCount - 1; x = x + 1)
            {
                PropertyInfo prop = colProps[x];
                gridColXml.Append("<column xpath='");
                gridColXml.Append(CCO.XML.EscapeXmlAttribute(colXPaths[x]));
                gridColXml.Append("' ");
                // Data type, data source, item type name for item properties, pattern, required
                // flag, stored length, default value, name and source item type name are added
                // where available.
                if (prop != null)
                {
                    InnovatorDataType dataType = prop.Data_type;
                    if (dataType != InnovatorDataType.undefined)
                    {
                        gridColXml.Append("data_type='");
                        gridColXml.Append(DataTypesConverter.InnDataTypesToString(dataType));
                        gridColXml.Append("' ");
                    }
                    string dataSource = prop.Data_source;
                    if (!string.IsNullOrEmpty(dataSource))
                    {
                        gridColXml.Append("data_source='");
                        gridColXml.Append(dataSource);
                        gridColXml.Append("' ");

                        // For item properties, the data source id is also resolved to a type name
                        // when the cache knows it.
                        if (dataType == InnovatorDataType.item_)
                        {
                            ItemTypeInfo itemTypeInf = CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Id, dataSource);
                            if (itemTypeInf != null)
                            {
                                gridColXml.Append("type='");
                                gridColXml.Append(itemTypeInf.Name);
                                gridColXml.Append("' ");
                            }
                        }
                    }

                    dataSource = prop.Pattern;
                    if (!string.IsNullOrEmpty(prop.Pattern))
                    {
                        gridColXml.Append("pattern='");
                        gridColXml.Append(dataSource);
                        gridColXml.Append("' ");
                    }
                    gridColXml.Append("is_required='");
                    if (prop.Is_required)
                    {
                        gridColXml.Append("1");
                    }
                    else
                    {
                        gridColXml.Append("0");
                    }
                    gridColXml.Append("' ");
                    // stored_length is written only when the property has one.
                    var storedLength = prop.Stored_length;
                    if (storedLength != null)
                    {
                        storedLength = prop.Stored_length;
                        dataSource = ((Int32)(storedLength)).ToString(CultureInfo.InvariantCulture);
                        gridColXml.Append("stored_length='");
                        gridColXml.Append(dataSource);
                        gridColXml.Append("' ");
                    }
                    if (!string.IsNullOrEmpty(prop.Default_value))
                    {
                        gridColXml.Append("default_value='");
                        gridColXml.Append(CCO.XML.EscapeXmlAttribute(prop.Default_value));
                        gridColXml.Append("' ");
                    }
                    dataSource = prop.Name;
                    if (!string.IsNullOrEmpty(dataSource))
                    {
                        gridColXml.Append("name='");
                        gridColXml.Append(CCO.XML.EscapeXmlAttribute(dataSource));
                        gridColXml.Append("' ");
                    }

                    dataSource = prop.Source_id;
                    if (!string.IsNullOrEmpty(dataSource))
                    {

                        ItemTypeInfo itemTypeInf = CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Id, dataSource);
                        if (itemTypeInf != null)
                        {
                            gridColXml.Append("source_it_name='");
                            gridColXml.Append(CCO.XML.EscapeXmlAttribute(itemTypeInf.Name));
                            gridColXml.Append("' ");
                        }
                    }
                    
                }
                gridColXml.Append("/>");
            }
            gridColXml.Append("</columns>");
            gridColXml.Append("<lists>");
            gridColXml.Append(listValues.ToString());
            gridColXml.Append("</lists>");

            XmlElement outputRoot = XML.MakeBordersImplementation(outDom);

            // The whole result is parsed only here, so a malformed piece from any step surfaces as
            // an XmlException from this assignment.
            outputRoot.InnerXml = gridColXml.ToString();
        }
        
        /// <summary>
        /// The first builder receives listitem entries for a grid `&lt;list&gt;` element; the
        /// second receives the raw list value Items wrapped in an Item of type List for the
        /// `&lt;lists&gt;` section. When the list is not in the cache, nothing is appended to
        /// either.
        /// </summary>
        private void AppendListValues(StringBuilder Lists, StringBuilder ListsXML, PropertyInfo prop)
        {
            ListInfo lst = CCO.Cache.GetListFromCache(prop.Data_source, CriteriaType.Id);
            if (lst == null)
            {
                return;
            }

            XmlElement[] listValsNodes = null;
            XmlElement curNd = null;

            // Filter lists also select the filter field, and their items come from the FilterValue
            // relationships.
            if (prop.Data_type == InnovatorDataType.filter_list_)
            {
                listValsNodes = lst.GetRelationships(ListInfo.TypeOfRelationship.FilterValue, "sort_order,value,label,filter", CCO);
            }
            else
            {
                listValsNodes = lst.GetRelationships(ListInfo.TypeOfRelationship.Value, "sort_order,value,label", CCO);
            }

            // The list id in this wrapper is the property's data source, so the client can match
            // lists to columns.
            ListsXML.Append("<Item type='List' id='");
            ListsXML.Append(prop.Data_source);
            ListsXML.Append("'");
            ListsXML.Append("><Relationships>");
            foreach (XmlElement curNd_loopVariable in listValsNodes)
            {
                curNd = curNd_loopVariable;
                ListsXML.Append(curNd.OuterXml);
            }
            ListsXML.Append("</Relationships></Item>");

            string curValue = null;
            string label = null;
            // Single-value lists start with an empty option so a value can be cleared; multi-value
            // lists get none.
            if (prop.Data_type != InnovatorDataType.mv_list_)
            {
                Lists.Append("<listitem value='' label=''/>");
            }
            // Values and labels are attribute-escaped into double-quoted attributes; an empty
            // label shows the value.
            foreach(XmlElement curNd_loopVariable in listValsNodes)
            {
                curNd = curNd_loopVariable;
                curValue = XML.GetNodeElement(curNd, "value");
                label = XML.GetNodeElement(curNd, "label");
                if (label == null || label.Length == 0)
                    label = curValue;
                Lists.Append("<listitem value=\"");
                Lists.Append(CCO.XML.EscapeXmlAttribute(curValue));
                Lists.Append("\" label=\"");
                Lists.Append(CCO.XML.EscapeXmlAttribute(label));
                Lists.Append("\"/>");
            }
        }
    }
}
