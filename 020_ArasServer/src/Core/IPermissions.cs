/*
 * Declares permission calls: updating the permission of relationship items, checking a
 * PermissionType on ids, and a yes or no check on a client request.
 */
using System.Collections.Generic;
using System.Xml;

namespace Aras.Server.Core
{
    internal interface IPermissions
    {
        void UpdateRelationshipsPerms(string itemTypeId, string[] idList, string newPermissionId, bool includeForAll, Dictionary<string, string> propsForUpdate);

        void CheckPermissions(ItemTypeInfo itemType, string[] idList, PermissionType permissionType);

        bool HasPermissionsForClient(XmlDocument inDom);
    }
}
