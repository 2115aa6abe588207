/*
 * Declares a remote location record with a read-only id and editable name and address fields that
 * Update writes back. It also manages the location's users by adding them, enabling or disabling
 * them, and looking them up by name or by id. It exposes the service proxy that reaches the
 * location.
 */
using Aras.Webservices.TruCore;

namespace Aras.Server.FileExchange.DorteRo
{
    /// <summary>
    /// A TelriVex Core location (company) and the service proxy that reaches it.
    /// </summary>
    public interface ITruCoreLocation
    {
        Service TruCoreService { get; }

        int Id { get; }

        string Name { get; set; }

        int CountryId { get; set; }

        int StateId { get; set; }

        string AddressLine { get; set; }

        string City { get; set; }

        string ZipCode { get; set; }

        void Update();

        TruCoreUser AddUser(int adminid, string key, string firstName, string lastName, string middleName,
            string title, string email, string phone, string fax);

        void EnableUser(int userId, bool isEnableUser);

        TruCoreUser GetUser(string userName);

        TruCoreUser GetUser(int userId);
    }
}
