/*
 * Adds a new alias Identity to an incoming request as an Alias relationship, unless the request
 * already carries one. The identity is named from first_name and last_name, or from login_name
 * when both are absent. The request item's owned_by_id is pointed at the new identity, and the
 * relationship is imported into inDom so the same request creates it.
 */
using System.Xml;

namespace Aras.Server.Core
{
    internal class AddAliasIdentity : CCProxy, IInternalMethod
    {
        internal AddAliasIdentity(CallContext callContext) : base(callContext)
        {
        }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            // Loaded first, so the early return still leaves an empty result.
            outDom.LoadXml("<empty />");
            var item = this.CCO.XML.GetNotNullRequestItem(inDom);
            if (item.SelectSingleNode("Relationships/Item[@type='Alias']") != null)
            {
                // Alias item has been passed, no need to create one
                return;
            }
            var firstName = XML.GetNodeElement(item, "first_name");
            var lastName = XML.GetNodeElement(item, "last_name");
            if (firstName == null)
            {
                firstName = "";
            }
            if (lastName == null)
            {
                lastName = "";
            }
            var name = (firstName + " " + lastName);
            // Only two empty names give a single space, so one name keeps its padding: first_name
            // 'Ann' with no last_name yields 'Ann '.
            if (name == " ")
            {
                name = XML.GetNodeElement(item, "login_name");
            }
            var aliasId = this.CCO.Utilities.NewId();
            XML.SetItemProperty(item, "owned_by_id", aliasId);
            var rels = XML.AppendNewElementIfNotExist(item, "Relationships");
            var doc = XML.CreateNewXMLDocument("<Item type='Alias' action='add'>" +
                                                   "\t<from_date>__now()</from_date>" +
                                                   "\t<related_id>" +
                                                       "\t\t<Item type='Identity' id='" + aliasId + "' action='add'>" +
                                                           "\t\t\t<is_alias>1</is_alias>" +
                                                       "\t\t</Item>" +
                                                   "\t</related_id></Item>");
            var aliasItem = (XmlElement) doc.DocumentElement.SelectSingleNode("/Item/related_id/Item");
            // Set through the DOM rather than in the template string, so characters in the name
            // cannot alter the markup.
            XML.SetItemProperty(aliasItem, "name", name);
            // The element belongs to a separate document and must be imported before it can be
            // appended.
            rels.AppendChild(rels.OwnerDocument.ImportNode(doc.DocumentElement, true));
        }
    }
}
