/*
 * Ways a license rule can be enforced, from Log (0) to NotifyAdministrator (3).
 */
using System.Web.Configuration;

namespace Aras.Server.Licensing
{
    internal enum EnforcementMode
    {
        Log,
        Warning,
        Error,
        NotifyAdministrator
    }
}
