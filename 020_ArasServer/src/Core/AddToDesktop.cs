/*
 * Replaces the request with an add of a Desktop item linking the requested item, by its item type
 * id and item id, to the current user at position 0,0, then runs the add with the original item's
 * type name.
 */
using System.Security;
using System.Xml;

namespace Aras.Server.Core
{
    internal class AddToDesktop : CCProxy, IInternalMethod
    {
        internal AddToDesktop(CallContext callContext) : base(callContext)
        {
        }

        public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var item = this.CCO.XML.GetNotNullRequestItem(inDom);
            var itemTypeName = item.GetAttribute("type");
            var itemType = this.CallContext.Cache.GetItemTypeFromCache(CriteriaType.TypeName, itemTypeName);
            // Overwrites inDom, so the caller's request is gone after this call; only the item id
            // is escaped before concatenation.
            inDom.LoadXml("<Item type='" + "Desktop" + "' action='add'>" + 
                          "<source_type>" + itemType.Id + "</source_type>" +
                          "<source_id>" + SecurityElement.Escape(item.GetAttribute("id")) +"</source_id>" +
                          "<related_id>" + this.CCO.Variables.GetUserID() + "</related_id>" + 
                          "<x_pos>0</x_pos>" + 
                          "<y_pos>0</y_pos>" +
                          "</Item>");
            this.CCO.AddItem.AddItemEx(inDom, outDom, itemTypeName);
        }
    }
}
