/*
 * Adds one role, BUILTIN\AppDomainOwner, held by the user whose name equals the Windows identity
 * the current process runs under; every other role check and user goes to the base Windows-token
 * provider.
 */
using System.Security.Principal;

namespace Aras.Server.RoleProviders
{
	public class WindowsTokenRoleProvider : System.Web.Security.WindowsTokenRoleProvider
	{
		private const string builtinRole = @"BUILTIN\AppDomainOwner";

		public override bool IsUserInRole(string username, string roleName)
		{
			if (roleName == builtinRole)
			{
				return username == GetAppDomainOwnerName();
			}
			return base.IsUserInRole(username, roleName);
		}

		public override string[] GetRolesForUser(string username)
		{
			// A matching user gets only this one role, not their Windows groups from the base
			// provider.
			if (username == GetAppDomainOwnerName())
			{
				return new[] { builtinRole };
			}
			return base.GetRolesForUser(username);
		}

		private static string GetAppDomainOwnerName()
		{
			WindowsIdentity currentIdentity = WindowsIdentity.GetCurrent();
			return currentIdentity.Name;
		}
	}
}
