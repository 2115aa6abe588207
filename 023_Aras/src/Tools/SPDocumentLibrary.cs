/*
 * Wraps one document library of a site and queries it through the Lists web service, using the
 * site's URL and credentials. Field definitions are fetched once from the list schema and cached,
 * and GetField, GetFields and the standard-field set all read from that cache. GetDocuments builds
 * the ViewFields, Query and QueryOptions elements, requests one page and turns each returned row
 * into an SPDocument. GetDocumentById and GetDocumentByName wrap it with a single equality filter
 * and keep the first match.
 */
using System;
using System.Collections;
using System.Linq;
using System.Security;
using System.Xml;
using System.Globalization;
using Aras.WebServices.Sharepoint;
using Aras.Net;

namespace Aras.Tools
{
    public class SPDocumentLibrary
    {
        public string Id {
            get; private set;
        }

        public string Title {
            get; private set;
        }

        internal SPSite ParentSite {
            get; private set;
        }

        /// <summary>
        /// Id takes the node's Name attribute and is the list name passed to GetList and
        /// GetListItems. Both attributes must be present, or reading .Value throws.
        /// </summary>
        internal SPDocumentLibrary(SPSite parent, XmlNode docLibNode) {
            this.ParentSite = parent;
            this.Id = docLibNode.Attributes["Name"].Value;
            this.Title = docLibNode.Attributes["Title"].Value;
        }

        /// <summary>
        /// The cache is filled by the first GetAllFields call and never refreshed, so later schema
        /// changes are not seen by this instance.
        /// </summary>
        ArrayList _allFields = null;

        public ArrayList GetAllFields() {
            if(_allFields == null) {
                ArrayList fields = new ArrayList();

                using(Lists lists = new Lists(this.ParentSite.Url)) {
                    lists.Credentials = this.ParentSite.Credentials;
                    XmlNode xn = lists.GetList(Id);
                    // local-name() matches Fields/Field whatever XML namespace the response uses.
                    XmlNodeList fieldsNodeList = xn.SelectNodes("*[local-name()='Fields']/*[local-name()='Field']");
                    
                    if(fieldsNodeList != null) {
                        foreach(XmlNode fieldDef in fieldsNodeList) {
                            fields.Add(new SPField(fieldDef));
                        }
                    }
                }
                _allFields = fields;
            }

            return _allFields;
        }

        public SPField GetField(string name) {
            GetAllFields();
            // Matching on the internal name is exact and case-sensitive. The first match wins, and
            // a missing name yields null.
            return _allFields.Cast<SPField>().FirstOrDefault(field => field.Name == name);
        }

        /// <summary>
        /// Names with no matching field are skipped, and a null array gives an empty list, so the
        /// result can be shorter than the input.
        /// </summary>
        public ArrayList GetFields(string[] names) {
            GetAllFields();
            ArrayList result = new ArrayList();

            if(names != null) {
                foreach(string name in names) {
                    SPField field = GetField(name);
                    if(field != null) {
                        result.Add(field);
                    }
                }
            }
            return result;
        }

        public ArrayList GetStandardFields() {
            return GetFields(SPField.StandardFields);
        }

        /// <summary>
        /// Returns the token for the next page, or null when no further page exists. For example,
        /// call with paging null and rows 100, then pass each returned token back until null comes
        /// out.
        /// </summary>
        public string GetDocuments(XmlDocument camlQuery, ArrayList fieldDefinitions, int rows, string paging, out ArrayList result) {
            result = new ArrayList();

            // Zero or negative rows sends an empty row limit, which leaves the page size to the
            // service.
            string rowLimit = rows>0 ? rows.ToString(CultureInfo.InvariantCulture) : string.Empty;

            XmlDocument xinnDoc = WindowsAuthenticationHelper.CreateXmlDocument();
            XmlElement viewFields = xinnDoc.CreateElement("ViewFields");
            // The same definitions choose the requested columns and drive the parsing of each row,
            // so both fall back to the standard fields together.
            if(fieldDefinitions == null || fieldDefinitions.Count == 0) {
                fieldDefinitions = GetStandardFields();
            }
            foreach(SPField fieldDef in fieldDefinitions) {
                XmlElement fNode = (XmlElement) viewFields.AppendChild(viewFields.OwnerDocument.CreateElement("FieldRef"));
                fNode.SetAttribute("Name",fieldDef.Name);
            }

            XmlElement query = xinnDoc.CreateElement("Query");
            if(camlQuery != null) {
                // Only the first Where element found anywhere in camlQuery is copied into the
                // query.
                query.InnerXml = camlQuery.SelectSingleNode("//Where").OuterXml;
            }

            XmlElement queryOptions = xinnDoc.CreateElement("QueryOptions");
            // Excluding mandatory columns keeps the response to the requested fields, and dates
            // come back in UTC.
            queryOptions.InnerXml =
                "<IncludeMandatoryColumns>FALSE</IncludeMandatoryColumns><DateInUtc>TRUE</DateInUtc>";
            
            if (paging != null) {
                XmlElement paginElement =
                    queryOptions.OwnerDocument.CreateElement("Paging");
                paginElement.SetAttribute("ListItemCollectionPositionNext", paging);
                queryOptions.AppendChild(paginElement);
            }
            XmlNode res;

            using(Lists lists = new Lists(this.ParentSite.Url)) {
                lists.Credentials = this.ParentSite.Credentials;
                res = lists.GetListItems(this.Id, "", query, viewFields, rowLimit, queryOptions, null);
            }
            
            XmlNode dataNode = res.SelectSingleNode("*[local-name(.)='data']");

            if(dataNode == null) {
                throw new FormatException(
                    String.Format(CultureInfo.CurrentCulture, "Unexpected format of the 'GetListItems' response:\n {0}",res.OuterXml));
            }
            // Rows are picked by 1-based XPath position, from *[1] to *[ItemCount], so ItemCount
            // must match the number of child elements of data.
            int itemCount = int.Parse(dataNode.Attributes["ItemCount"].Value, CultureInfo.InvariantCulture);
           
            for(int i=0; i<itemCount; i++) {
                result.Add(new SPDocument(this, (XmlElement) dataNode.SelectSingleNode(
                    String.Format(CultureInfo.InvariantCulture, "*[{0}]", i + 1)), fieldDefinitions));
            }

            XmlAttribute nextAttr = dataNode.Attributes["ListItemCollectionPositionNext"];
            return nextAttr != null ? nextAttr.Value : null;
        }

        public SPDocument GetDocumentById(string docId, ArrayList fieldDefinitions) {
            XmlDocument caml = WindowsAuthenticationHelper.CreateXmlDocument();
            // SecurityElement.Escape keeps characters such as < and & in the value from breaking
            // the CAML XML. A row limit of -1 sends no limit, and only the first page is read.
            caml.LoadXml(String.Format(CultureInfo.InvariantCulture,
                "<Where><Eq><FieldRef Name='ID'/><Value Type='Counter'>{0}</Value></Eq></Where>",
                                  SecurityElement.Escape(docId)));
            ArrayList res;
            GetDocuments(caml, fieldDefinitions, -1, null, out res);
            return res.Count > 0 ? (SPDocument)res[0] : null;
        }


        public SPDocument GetDocumentByName(string docPath, ArrayList fieldDefinitions)
        {
            XmlDocument caml = WindowsAuthenticationHelper.CreateXmlDocument();
            // The value is compared against each item's FileLeafRef field, and the first match is
            // returned, or null if none matches.
            caml.LoadXml(String.Format(CultureInfo.InvariantCulture,
                "<Where><Eq><FieldRef Name='FileLeafRef'/><Value Type='File'>{0}</Value></Eq></Where>",
                                  SecurityElement.Escape(docPath)));
            ArrayList res;
            GetDocuments(caml, fieldDefinitions, -1, null, out res);
            return res.Count > 0 ? (SPDocument)res[0] : null;
        }

        public override string ToString() {
            return this.Title;
        }
    }
}
