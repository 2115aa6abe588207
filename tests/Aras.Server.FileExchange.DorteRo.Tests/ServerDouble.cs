/*
 * Answers the provider's AML calls from an XmlDocument held in memory. Items given to Add, or sent
 * with action add, are stored flat under one Store root: nested Relationships items become
 * separate entries carrying their parent's id as source_id, and a get rebuilds Relationships from
 * those links. CallAction first requires a stored item whose id equals UserId. It then handles
 * getidentitylist, or each request Item in turn, importing results into a SOAP Result; the first
 * request that yields nothing replaces the whole reply with a SOAP Fault.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Aras.IOM;

namespace Aras.Server.FileExchange.DorteRo.Tests
{
    /// <summary>
    /// The server as the provider reaches it through its connection: items kept in
    /// memory, answering AML get (by id, idlist or property, with Relationships, config_path and
    /// item-valued selects), add and edit, and the getidentitylist action; it refuses every
    /// request of a user it does not hold.
    /// </summary>
    internal class ServerDouble : ServerConnectionBase
    {
        private const string Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        /// <summary>
        /// Every stored item is a direct child of the Store element, so Find, Related and Get all
        /// scan that one list.
        /// </summary>
        private readonly XmlDocument _store = new XmlDocument();

        /// <summary>
        /// Must equal the id of some stored item, of any type, or every CallAction answers with a
        /// Fault.
        /// </summary>
        internal string UserId = "";
        /// <summary>
        /// Returned verbatim as the text of the getidentitylist Result, for example "IDB,WORLD".
        /// </summary>
        internal string IdentityList = "";

        internal ServerDouble()
        {
            _store.LoadXml("<Store/>");
        }

        /// <summary>Stores items given as AML (an Item, or several under one root).</summary>
        internal void Add(string aml)
        {
            var doc = new XmlDocument();
            // Wrapping in an AML root lets several top-level Item elements parse as one document;
            // each of them is stored with no source_id.
            doc.LoadXml("<AML>" + aml + "</AML>");
            foreach (XmlElement item in doc.DocumentElement.SelectNodes("Item"))
            {
                AddItem(item, null);
            }
        }

        internal XmlElement Find(string id)
        {
            // Returns the first item with that id, so with duplicate ids the earlier one wins;
            // null when none matches.
            return _store.DocumentElement.ChildNodes.Cast<XmlElement>().FirstOrDefault(i => i.GetAttribute("id") == id);
        }

        internal IEnumerable<XmlElement> Related(string sourceId, string type)
        {
            // Children are found by their source_id text; for example, type Located with source_id
            // F1 yields the seeded Located item L1.
            return _store.DocumentElement.ChildNodes.Cast<XmlElement>()
                .Where(i => i.GetAttribute("type") == type && Prop(i, "source_id") == sourceId);
        }

        public override void CallAction(string actionName, XmlDocument inDom, XmlDocument outDom)
        {
            // Envelope reloads outDom, so anything it held before is discarded.
            XmlElement result = Envelope(outDom);
            if (Find(UserId) == null)
            {
                Fault(outDom, "Not a valid user: " + UserId);
                return;
            }
            if (actionName == "getidentitylist")
            {
                result.InnerText = IdentityList;
                return;
            }

            // An AML root carries several requests; any other root is taken as a single request
            // Item.
            var requests = inDom.DocumentElement.LocalName == "AML"
                ? inDom.DocumentElement.SelectNodes("Item").Cast<XmlElement>().ToList()
                : new List<XmlElement> { inDom.DocumentElement };
            foreach (XmlElement request in requests)
            {
                string action = request.GetAttribute("action");
                // Only get and add are recognised by name; any other action, or none at all, is
                // handled as an edit of the item with the request's id.
                List<XmlElement> found = action == "get" ? Get(request) : new List<XmlElement> { action == "add" ? AddItem(request, null) : Edit(request) };
                // An empty get, or an edit of an unknown id, ends the call. Fault reloads outDom,
                // which drops results already appended, and later requests are not run.
                if (found.Count == 0 || found[0] == null)
                {
                    Fault(outDom, "No items of type " + request.GetAttribute("type") + " found.");
                    return;
                }
                foreach (XmlElement item in found)
                {
                    result.AppendChild(outDom.ImportNode(item, true));
                }
            }
        }

        private List<XmlElement> Get(XmlElement request)
        {
            // Filters stored items by type, then by id and by idlist when these are given
            // (GetAttribute yields empty text for a missing attribute), then by each property
            // child of the request. A condition of "is not null" needs non-empty text; otherwise
            // the text must be equal. Absent and empty properties both read as empty text.
            string id = request.GetAttribute("id");
            string[] idlist = request.GetAttribute("idlist").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            var matches = _store.DocumentElement.ChildNodes.Cast<XmlElement>()
                .Where(i => i.GetAttribute("type") == request.GetAttribute("type"))
                .Where(i => id == "" || i.GetAttribute("id") == id)
                .Where(i => idlist.Length == 0 || idlist.Contains(i.GetAttribute("id")))
                .Where(i => Properties(request).All(p => p.GetAttribute("condition") == "is not null" ? Prop(i, p.LocalName) != "" : Prop(i, p.LocalName) == p.InnerText))
                .ToList();

            var result = new List<XmlElement>();
            foreach (XmlElement match in matches)
            {
                // Expansion and Relationships go onto a deep clone, so the stored item is
                // unchanged between calls.
                var copy = (XmlElement)match.CloneNode(true);
                ExpandItemProperties(copy, request.GetAttribute("select"));
                var relationshipRequests = request.SelectNodes("Relationships/Item").Cast<XmlElement>().ToList();
                string configPath = request.GetAttribute("config_path");
                // Each config_path segment after the first names a relationship type, read with
                // the part of select after the last '|'. For example, ".|FileExchangeTxnState"
                // with select "txn_number, ... ,|file_name, file_id, status" adds one request for
                // FileExchangeTxnState with select "file_name, file_id, status".
                foreach (string type in configPath.Split('|').Skip(1))
                {
                    XmlElement r = request.OwnerDocument.CreateElement("Item");
                    r.SetAttribute("type", type);
                    r.SetAttribute("select", request.GetAttribute("select").Split('|').Last());
                    relationshipRequests.Add(r);
                }
                if (relationshipRequests.Count > 0)
                {
                    // Added only when some relationship was requested. Every property of each
                    // related item is kept: select only decides which item-valued properties are
                    // expanded.
                    XmlElement rels = (XmlElement)copy.AppendChild(copy.OwnerDocument.CreateElement("Relationships"));
                    foreach (XmlElement r in relationshipRequests)
                    {
                        foreach (XmlElement related in Related(match.GetAttribute("id"), r.GetAttribute("type")))
                        {
                            var relatedCopy = (XmlElement)rels.AppendChild(copy.OwnerDocument.ImportNode(related, true));
                            ExpandItemProperties(relatedCopy, r.GetAttribute("select"));
                        }
                    }
                }
                result.Add(copy);
            }
            return result;
        }

        /// <summary>A select such as "related_id(vault_url_pattern)" returns that property as the item it names.</summary>
        private void ExpandItemProperties(XmlElement item, string select)
        {
            // Only parts with a parenthesis matter. The trimmed name before it is looked up as a
            // property, whose text is then looked up as a stored id, and the whole stored item
            // replaces that text. For related_id V1, related_id comes back holding all of Vault
            // V1, not only vault_url_pattern. An unknown id or a missing property leaves the item
            // as it was.
            foreach (string part in select.Split(','))
            {
                int paren = part.IndexOf('(');
                if (paren < 0)
                {
                    continue;
                }
                XmlElement property = item[part.Substring(0, paren).Trim()];
                XmlElement target = property == null ? null : Find(property.InnerText);
                if (target != null)
                {
                    property.InnerXml = target.OuterXml;
                }
            }
        }

        private XmlElement AddItem(XmlElement request, string sourceId)
        {
            // The request is copied into the store first. A missing id becomes a new GUID written
            // as 32 upper-case hex digits, and the action attribute is dropped so later gets do
            // not return it.
            var item = (XmlElement)_store.DocumentElement.AppendChild(_store.ImportNode(request, true));
            if (item.GetAttribute("id") == "")
            {
                item.SetAttribute("id", Guid.NewGuid().ToString("N").ToUpperInvariant());
            }
            item.RemoveAttribute("action");
            if (sourceId != null)
            {
                SetProp(item, "source_id", sourceId);
            }
            XmlElement rels = item["Relationships"];
            if (rels != null)
            {
                // Relationships are detached from the stored copy, and each child is stored
                // recursively as its own item with this item's id as source_id; the returned item
                // therefore has no Relationships.
                item.RemoveChild(rels);
                foreach (XmlElement related in rels.SelectNodes("Item"))
                {
                    AddItem(related, item.GetAttribute("id"));
                }
            }
            return item;
        }

        private XmlElement Edit(XmlElement request)
        {
            XmlElement item = Find(request.GetAttribute("id"));
            if (item == null)
            {
                return null;
            }
            // Properties are overwritten or created by name. Nested relationship items are edited
            // by their own ids, and any with an unknown id are skipped without a Fault.
            foreach (XmlElement property in Properties(request))
            {
                SetProp(item, property.LocalName, property.InnerText);
            }
            foreach (XmlElement related in request.SelectNodes("Relationships/Item"))
            {
                Edit(related);
            }
            return item;
        }

        private static IEnumerable<XmlElement> Properties(XmlElement item)
        {
            // Attributes never count as properties; only child elements other than Relationships
            // do.
            return item.ChildNodes.OfType<XmlElement>().Where(e => e.LocalName != "Relationships");
        }

        internal static string Prop(XmlElement item, string name)
        {
            XmlElement property = item[name];
            return property == null ? "" : property.InnerText;
        }

        private static void SetProp(XmlElement item, string name, string value)
        {
            XmlElement property = item[name] ?? (XmlElement)item.AppendChild(item.OwnerDocument.CreateElement(name));
            property.InnerText = value;
        }

        private static XmlElement Envelope(XmlDocument outDom)
        {
            outDom.LoadXml("<SOAP-ENV:Envelope xmlns:SOAP-ENV='" + Soap + "'><SOAP-ENV:Body><Result/></SOAP-ENV:Body></SOAP-ENV:Envelope>");
            return (XmlElement)outDom.DocumentElement.FirstChild.FirstChild;
        }

        private static void Fault(XmlDocument outDom, string message)
        {
            outDom.LoadXml("<SOAP-ENV:Envelope xmlns:SOAP-ENV='" + Soap + "'><SOAP-ENV:Body><SOAP-ENV:Fault><faultcode>0</faultcode><faultstring/></SOAP-ENV:Fault></SOAP-ENV:Body></SOAP-ENV:Envelope>");
            // Setting InnerText escapes the message, so a type name containing markup characters
            // still gives well-formed XML.
            outDom.SelectSingleNode("//faultstring").InnerText = message;
        }

        public override string getUserID()
        {
            return UserId;
        }

        public override string GetDatabaseName()
        {
            return "Main";
        }

        public override string GetValidateUserXmlResult()
        {
            return "";
        }

        protected override string UserName
        {
            get { return "admin"; }
        }

        protected override string UserPassword
        {
            get { return ""; }
        }
    }
}
