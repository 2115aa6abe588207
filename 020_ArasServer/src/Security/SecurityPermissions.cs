/*
 * Exposes the static grant, revoke and super-user checks of Permissions through
 * ISecurityPermissions, so holders of the interface act on the current session's Permissions
 * instance.
 */
using Aras.Server.Core;

namespace Aras.Server.Security
{
    class SecurityPermissions : ISecurityPermissions
    {
        public bool GrantIdentity(Identity identity)
        {
            return Permissions.GrantIdentity(identity);
        }

        public bool RevokeIdentity(Identity identity)
        {
            return Permissions.RevokeIdentity(identity);
        }

        public void ThrowErrorIfNotSuperUser(IErrorLookup errorLookup, string operation, bool adminOk)
        {
            Permissions.ThrowErrorIfNotSuperUser(errorLookup, operation, adminOk);
        }
    }
}
