/*
 * Read access to per-session and server values: user and login ids, client address, locale,
 * license data, server name, and user lookups against a database.
 */
using System.Diagnostics.CodeAnalysis;

namespace Aras.Server.Core
{
  internal interface IVariables
  {
    /// <summary>
    /// Suppresses the naming-rule warning for the ID abbreviation; the Addr attribute below does
    /// the same for the spelling rule.
    /// </summary>
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "ID")]
    string GetUserID();

    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "ID")]
    string GetAuthUserID();

    string GetLoginName();

    [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Addr")]
    string GetUserIPAddr();
    
    string GetServerLocale(bool isCaching);

    string GetFrameworkLicenseKey();

    Enums.LicenseType GetLicenseType();

    string GetServerName();
    
    IInnovatorDataSet GetUserInfo(string userName, string password, InnovatorDatabase connection);

    int GetActiveUsersCount(IInnovatorDatabase innovatorDatabase);
  }
}
