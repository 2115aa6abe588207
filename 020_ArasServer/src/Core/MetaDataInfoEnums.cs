/*
 * Byte-sized metadata enums. In PermissionType, can_get is 0 and the later members count up, so
 * can_change_access is 5.
 */
namespace Aras.Server.Core {
    internal enum ImplementationType : byte {
        Table,
        Polymorphic
    }

    internal enum PermissionType : byte {
        can_get=0,
        can_add,
        can_discover,
        can_update,
        can_delete,
        can_change_access
    }
}
