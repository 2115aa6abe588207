/*
 * Variant of the dedicated-user page that acts as the Windows user who sent the request. All Load
 * handling runs while impersonating the caller's logon identity. InitVariables takes only the
 * action and URL from headers, checks that the identity is authenticated, uses Kerberos and allows
 * delegation, and then sets Credentials to the default credentials. Under impersonation, those
 * default credentials carry the caller's identity.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Net;
using System.Security.Principal;
using System.Web;

namespace Aras.Tools
{
    public class WindowsAuthenticationHandler : Tools.DedicatedUserHandler
    {
        protected override void SPHandler_Load(object sender, EventArgs e)
        {
            WindowsImpersonationContext impersonationContext = Context.Request.LogonUserIdentity.Impersonate();

            try
            {
                // Impersonation is undone in finally, so the thread doesn't keep the caller's
                // identity after an exception.
                base.SPHandler_Load(sender, e);
            }
            finally
            {
                impersonationContext.Undo();
            }
        }

        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters")]
        protected override bool InitVariables()
        {
            if (Request.Headers["SP-Action"] == null)
            {
                SetResponseErrorMessage("Couldn't find 'action' field.");
                return false;
            }
            Action = HttpUtility.UrlDecode(Request.Headers["SP-Action"]);

            if (Request.Headers["SP-Url"] == null)
            {
                SetResponseErrorMessage("Couldn't find 'url' field.");
                return false;
            }
            URL = HttpUtility.UrlDecode(Request.Headers["SP-Url"]);

            return Authenticate();
        }

        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters")]
        private bool Authenticate()
        {
            if (!Request.LogonUserIdentity.IsAuthenticated)
            {
                SetResponseErrorMessage("User is not authenticated.");
                return false;
            }

            // An Authorization header shorter than 1500 characters is taken as not Kerberos and
            // refused. Longer headers pass.
            if (Request.Headers["Authorization"] != null && Context.Request.Headers["Authorization"].Length < 1500)
            {
                SetResponseErrorMessage("To use Windows Authentication Mode 'Kerberos' authentication should be configured.");
                return false;
            }

            // The Delegation level is required for the impersonated identity to be passed on to
            // the SharePoint server in a second hop.
            if (Request.LogonUserIdentity.ImpersonationLevel != TokenImpersonationLevel.Delegation)
            {
                SetResponseErrorMessage("User Identity impersonation level should be 'Delegation'.");
                return false;
            }

            Credentials = CredentialCache.DefaultCredentials;
            return true;
        }
    }
}
