using Aras.Server.Core;

namespace Aras.Server.Security
{
    /// <summary>
    /// Grants and revokes identities for the current session and checks for the super user.
    /// </summary>
    internal interface ISecurityPermissions
    {
        bool GrantIdentity(Identity identity);

        bool RevokeIdentity(Identity identity);

        void ThrowErrorIfNotSuperUser(IErrorLookup errorLookup, string operation, bool adminOk);
    }
}
