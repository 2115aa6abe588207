/*
 * Reads per-request and server values: the user and authenticated user ids, the login name, the
 * client IP, the locale, the framework license key, the license type and the server name. It also
 * has two database queries, one for user info and one for the active user count.
 */
using Enums;

namespace Aras.Server.Core
{
    internal interface IVariables
    {
        // Interface to Variables functions

        // User

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "ID")]
        string GetUserID();

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "ID")]
        string GetAuthUserID();

        string GetLoginName();

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Addr")]
        string GetUserIPAddr();

        // locale

        string GetServerLocale(bool isCaching);

        string GetFrameworkLicenseKey();
        
        // License

        LicenseType GetLicenseType();

        // ServerName

        string GetServerName();

        // User info

        IInnovatorDataSet GetUserInfo(string userName, string password, InnovatorDatabase connection);

        /// <summary>
        /// Unlike GetUserInfo, which takes the concrete InnovatorDatabase, this method takes the
        /// database as the IInnovatorDatabase interface.
        /// </summary>
        int GetActiveUsersCount(IInnovatorDatabase innovatorDatabase);
    }
}
