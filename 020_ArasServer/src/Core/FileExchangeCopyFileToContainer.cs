/*
 * Copies a File item into a container and then gives the copy the File type's default access
 * settings. Before copying it looks up the team_id property of the File ItemType and the related
 * id of the default Allowed Permission for File. The copy is made by CopyItem2Internal from the
 * incoming request. The new File is then edited to carry that permission and the team_id
 * property's default value, with Super User rights granted only for that edit.
 */
using System;
using System.Xml;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml.Serialization;
using Microsoft.VisualBasic.CompilerServices;
using System.CodeDom.Compiler;
using Aras.Server.Security;

namespace Aras.Server.Core {
internal class FileExchangeCopyFileToContainer : CCProxy, IInternalMethod
{
    internal FileExchangeCopyFileToContainer(CallContext callContext) : base(callContext) { }
    public void Main(XmlDocument inDom
    , XmlDocument outDom
    , Object eventData)
    {
        ItemTypeInfo itemTypeFileInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName,
            "File");

        PropertyInfo teamPropInfo = CCO.Cache.GetPropertyInfoFromCache(itemTypeFileInfo.Id, "team_id");

        // get default permission
        XmlDocument getPermDoc = XML.CreateNewXMLDocument();
        getPermDoc.LoadXml("<Item type='Allowed Permission' action='get' select='related_id(id)'>" +
            "\t<is_default>1</is_default>" + "\t<source_id>" + itemTypeFileInfo.Id + "</source_id></Item>");

        // The permission lookup writes to outDom, which the copy later overwrites, so the
        // permission id has to be read out right after this call.
        CCO.GetItem.GetItemInternal(getPermDoc, outDom);

        XmlElement permItemEl = CCO.XML.GetNotNullResponseItem(outDom);
        string permissionId = permItemEl.SelectSingleNode("related_id/Item/@id").Value;

        // copy new file to container 
        CCO.ExportImport.CopyItem2Internal(inDom, outDom);
        // A failed copy is returned as it is, and no edit is tried.
        if(XML.HasAnyFault(outDom)) {
            return;
        }

        XmlElement newFileItemEl = CCO.XML.GetNotNullResponseItem(outDom);

        XmlDocument editItemDom = XML.CreateNewXMLDocument();

        editItemDom.LoadXml("<Item type='File' id='" + newFileItemEl.GetAttribute("id") + "'" +
            " action='edit'>" +
            "\t<permission_id>" + permissionId + "</permission_id>" +
            "\t<team_id>" + teamPropInfo.Default_value + "</team_id></Item>");

        Identity rightsIdentity = Identity.GetById(SysIdentities.Super_User);
        // The revoke sits in finally so the Super User rights are withdrawn even when the edit
        // throws.
        try {
            Aras.Server.Security.Permissions.GrantIdentity(rightsIdentity);
            ApplyItemInternal(editItemDom, outDom);
        } finally {
            Aras.Server.Security.Permissions.RevokeIdentity(rightsIdentity);
        }
    }
};
} // namespace
