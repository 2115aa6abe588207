/*
 * Checks that the current user may get every File whose id appears in the comma-separated idlist
 * attribute of the root File item; nothing is written to outDom.
 */
using System.Xml;

namespace Aras.Server.Core
{
    internal class VaultServerCheckFilesPermissions : CCProxy, IInternalMethod
    {
        internal VaultServerCheckFilesPermissions(CallContext callContext) : base(callContext)
        {
        }

        public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var itemNode = inDom.SelectSingleNode("/Item[@type='File']");
            var idListAttr = itemNode.Attributes["idlist"];
            var idList = idListAttr.Value;
            var itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "File");
            CCO.Permissions.CheckPermissions(itemTypeInfo, idList.Split(','), PermissionType.can_get);
        }
    }
}
