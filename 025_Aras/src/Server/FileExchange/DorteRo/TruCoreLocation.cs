using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;

namespace Aras.Server.FileExchange.DorteRo
{
    /// <summary>
    /// Provides interfaces to manipulate TelriVex Core "location"(company) information.
    /// Telrivex Core location concept corresponds to the company table in Aras Innovator.
    /// One TelriVex Core location can be associated with only one Aras Innovator company
    /// and vice versa.
    /// </summary>
    public class TruCoreLocation : TruCoreBase, ITruCoreLocation
    {
        /// <summary>
        /// Holds values of the corresponding TelriVex Core location.
        /// </summary>
        private readonly Aras.Webservices.TruCore.LocationBE _locationDetails;

        /// <summary>
        /// Initializes a new instance of the <see cref="TruCoreLocation"/> class. 
        /// </summary>
        /// <param name="license">License that should be used for DorteRo.</param>
        public TruCoreLocation(string license) : base(license)
        {
            // The location details are fetched once, when the object is constructed. The
            // properties below read and write this local copy, and only Update sends changes back
            // to the service.
            _locationDetails = TruCoreService.GetLocationDetails();
        }

        #region Interface TruCoreLocation Implementation

        /// <summary>
        /// Gets the Telrivex Core location ID.
        /// </summary>
        public int Id 
        { 
            get 
            { 
                return _locationDetails.LocationID; 
            } 
        }

        /// <summary>
        /// Gets or sets the Telrivex Core location name.
        /// </summary>
        public string Name
        {
            get
            {
                return _locationDetails.LocationName;
            }

            set
            {
                _locationDetails.LocationName = value;
            }
        }

        /// <summary>
        /// Gets or sets the Telrivex Core location country ID.
        /// </summary>
        public int CountryId
        {
            get
            {
                return _locationDetails.CountryId;
            }

            set
            {
                _locationDetails.CountryId = value;
            }
        }

        /// <summary>
        /// Gets or sets the Telrivex Core location state ID.
        /// </summary>
        public int StateId
        {
            get
            {
                return _locationDetails.StateId;
            }

            set
            {
                _locationDetails.StateId = value;
            }
        }

        /// <summary>
        /// Gets or sets the Telrivex Core location AddressLine.
        /// </summary>
        public string AddressLine
        {
            get
            {
                return _locationDetails.AddressLine1;
            }

            set
            {
                _locationDetails.AddressLine1 = value;
            }
        }

        /// <summary>
        /// Gets or sets the Telrivex Core location city.
        /// </summary>
        public string City
        {
            get
            {
                return _locationDetails.City;
            }

            set
            {
                _locationDetails.City = value;
            }
        }

        /// <summary>
        /// Gets or sets the Telrivex Core location zip code.
        /// </summary>
        public string ZipCode
        {
            get
            {
                return _locationDetails.ZipCode;
            }

            set
            {
                _locationDetails.ZipCode = value;
            }
        }

        /// <summary>
        /// Updates Telrivex Core location information.
        /// If Telrivex Core returns error, the method will inform about the error.
        /// </summary>
        /// <exception cref="TruCoreLocationException">When Telrivex Core service reports an error.</exception>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception>
        public void Update()
        {
            int result = TruCoreService.UpdateLocationDetails(_locationDetails);
            // Any non-zero result is reported as a duplicate company, whatever code the service
            // actually returned.
            if (result != 0)
            {
                throw new TruCoreLocationException("Company exists either with the same Name or the same Address, Country, City, Region.");
            }
        }

        /// <summary>
        /// Adds a TruCore user to current location (company).
        /// The first and last names, title are mandatory. The user name that will be added to
        /// TruCore be tied to the first name and last name, although TruCore will always take 
        /// care of whether such user already exists.
        /// </summary>
        /// <param name="key">
        /// Will be amended to the end of the TelriVex CorebUser User Name(<see cref="TruCoreUser"/>) to identify the user.
        /// </param>
        /// <param name="firstName">User first name.</param>
        /// <param name="lastName">User last name.</param>
        /// <param name="middleName">User middle name.</param>
        /// <param name="title">User title.</param>
        /// <param name="email">User email</param>
        /// <param name="phone">User phone</param>
        /// <param name="fax">User fax</param>
        /// <param name="adminid">
        /// If the ID of the administrator is not specified (or specified as -1), the user itself will be used as 
        /// an administrator, and the operation will fail if the administrator is not active.
        /// </param>
        /// <returns>A TelriVex Core user that was added.</returns>
        /// <exception cref="TruCoreLocationException">When Aras Innovator can't do operations.</exception>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception>
        [SuppressMessage("Microsoft.Naming", "CA2204:Literals should be spelled correctly", MessageId = "Dr")]
        [SuppressMessage("Microsoft.Naming", "CA2204:Literals should be spelled correctly", MessageId = "Ms")]
        public TruCoreUser AddUser(
            int adminid,
            string key,
            string firstName,
            string lastName,
            string middleName,
            string title,
            string email,
            string phone,
            string fax)
        {
            // The key is checked here as well, although the message lists only the name and title
            // fields. An empty key would leave the user name ending in a bare "_".
            if (string.IsNullOrEmpty(key) || string.IsNullOrEmpty(firstName)
                || string.IsNullOrEmpty(lastName) || string.IsNullOrEmpty(title))
            {
                throw new TruCoreLocationException("The following properties can't be empty: 'first name', 'last name', 'title'");
            }

            // Adding users is limited to the one company whose name matches "TRUARAS", ignoring
            // case under the current culture. Every other location is rejected before any remote
            // call.
            if (!_locationDetails.CompanyName.Equals("TRUARAS", StringComparison.CurrentCultureIgnoreCase))
            {
                throw new TruCoreLocationException("The operation is allowed only for 'TRUARAS' company");
            }

            // The user name is the first initial plus the last name, trimmed and upper-cased with
            // invariant rules so the result does not depend on the server culture. For example,
            // "John" and "Smith" give "JSMITH".
            string userName = (firstName.Substring(0, 1) + lastName).Trim().ToUpperInvariant();
            // The base name is cut to 17 characters before the "_" and key are added, so only the
            // key part can push the total length past 18. For example, "Alexandra" and
            // "Montgomery-Wellington" give "AMONTGOMERY-WELLI".
            if (userName.Length > 17)
            {
                userName = userName.Substring(0, 17);
            }

            // The key is appended after truncation, so two users with the same initial and last
            // name are told apart only by their keys.
            userName += "_" + key;

            // The title check is case-sensitive and runs after the user name is built but before
            // any service call, so an invalid title never creates a remote user.
            if (title != "Mr" && title != "Mrs" && title != "Miss" && title != "Ms" && title != "Dr")
            {
                throw new TruCoreLocationException("The title must be one of the following: Mr, Mrs, Miss, Ms, Dr");
            }

            int result = TruCoreService.AddUser(
                userName,
                title,
                firstName,
                lastName,
                middleName,
                email,
                phone,
                fax);
            // Only negative results count as failures. Zero and positive values are taken as
            // success and the method goes on to look up the new user.
            if (result < 0)
            {
                string msg = string.Format(
                CultureInfo.InvariantCulture,
                "Error: web service method \"AddUser(uname='{0}', title='{1}',first_name='{2}', last_name='{3}', middle_name='{4}', email='{5}', phone='{6}', fax='{7}')\" returned '{8}'.",
                userName, title, firstName, lastName, middleName, email, phone, fax, result);

                // Each known negative code adds its own reason to the message. Any other negative
                // value is reported as unknown, and the raw value always stays in the message.
                switch (result)
                {
                    case -1:
                        msg += " User name already exists in TruCore";
                        break;
                    case -2:
                        msg += " User name already exists as pending registration in TruCore";
                        break;
                    case -3:
                        msg += " Location is invalid";
                        break;
                    case -4:
                        msg += " Title is invalid";
                        break;
                    default:
                        msg += " Unknown error";
                        break;
                }

                throw new TruCoreLocationException(msg);
            }

            // The new user is found again by its generated name, because the add call returns only
            // a status code and not the user's ID.
            TruCoreUser newUser = GetUser(userName);

            // An admin ID of -1 means the new user acts as its own administrator for the status
            // change and the subscription assignment below.
            if (adminid == -1)
            {
                adminid = newUser.Id;
            }

            // Set user to Active.
            ChangeStatus(newUser.Id, true, adminid);

            // assign the subscription(s) to the users that were added
            var subscriptions = TruCoreService.GetAvailableSubscriptionsForUser(_locationDetails.CompanyId);
            // A null or empty subscription list is an error. The user has already been added and
            // activated at this point.
            if (subscriptions == null || subscriptions.Length == 0)
            {
                throw new TruCoreLocationException("Error: no subscriptions available for the TRUARAS");
            }

            bool haveSubscriptionToAssign = false;
            // Only subscriptions with free seats are used, and the user is assigned to every one
            // of them, not just the first.
            foreach (var subscription in subscriptions.Where((sub) => sub.AvailableUsers > 0))
            {
                haveSubscriptionToAssign = true;
                try
                {
                    // The subscription call takes the user ID as an invariant-culture string,
                    // while the location ID and admin ID are passed as integers.
                    TruCoreService.AssignUsersToSubsription(
                        newUser.Id.ToString(CultureInfo.InvariantCulture),
                        subscription.SubscriptionIDValue,
                        Id,
                        subscription.ProductID,
                        adminid);
                }
                catch (Exception exc)
                {
                    string errorMsg = "Error: failed to assign user (first_name='" + firstName
                        + "', last_name='" + lastName
                        + "') to the subscription with ID='" + subscription.SubscriptionIDValue + "'";
                    throw new TruCoreLocationException(errorMsg, exc);
                }
            }

            // The flag separates "subscriptions exist but all are full" from the empty-list case
            // handled above.
            if (!haveSubscriptionToAssign)
            {
                throw new TruCoreLocationException(
                    "All available subscriptions have exceeded number of users that could be assigned to them. Please report the problem to Aras Corp. support");
            }

            return newUser;
        }

        /// <summary>
        /// Enables or disables a TelriVex Core user.
        /// </summary>
        /// <param name="userId">The ID of the user.</param>
        /// <param name="isEnableUser">If set to <c>true</c> the user will be enabled, otherwise the user will be disabled.</param>
        /// <exception cref="TruCoreLocationException">When Aras Innovator can't do operations.</exception>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception>
        public void EnableUser(int userId, bool isEnableUser)
        {
            ChangeStatus(userId, isEnableUser, userId);
        }

        /// <summary>
        /// Gets a TelriVex Core user by its user name.
        /// </summary>
        /// <param name="userName">Name of the user.</param>
        /// <returns>TelriVex Core user with the specified name or null</returns>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception>
        public TruCoreUser GetUser(string userName)
        {
            Aras.Webservices.TruCore.UserBE[] users = TruCoreService.GetLocationUsers();

            // The name match is exact and case-sensitive. If more than one user matches, the first
            // one wins, and null is returned when none match.
            return users.Where((user) => user.UserName == userName)
                .Select((user) => new TruCoreUser(this, user)).FirstOrDefault();
        }

        /// <summary>
        /// Gets a TelriVex Core user by its ID.
        /// </summary>
        /// <param name="userId">The ID of the user.</param>
        /// <returns>TelriVex Core user with the specified ID or null.</returns>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception>
        public TruCoreUser GetUser(int userId)
        {
            var users = TruCoreService.GetLocationUsers();
            // A null user list from the service is treated as no match and returns null.
            if (users != null)
            {
                return users.Where((user) => user.UserID == userId).Select(
                    (user) => new TruCoreUser(this, user)).FirstOrDefault();
            }
            return null;
        }

        #endregion
        
        #region TruCoreLocation Additional Properties and Methods
        /// <summary>
        /// Gets system user id for web service user.
        /// </summary>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception>
        internal int ServiceUserId
        {
            get
            {
                // This property is not cached, so every read makes a remote call.
                return TruCoreService.GetServiceUserId();
            }
        }

        /// <summary>
        /// Gets public key for service user.
        /// </summary>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception>
        internal string ServiceUserPublicKey
        {
            get
            {
                return TruCoreService.GetServiceUserPublicKey();
            }
        }

        /// <summary>
        /// Gets public key for Telrivex Aras free community.
        /// </summary>
        internal string FreeCommunityPublicKey
        {
            get
            {
                // Both community keys are looked up for the fixed community ID in the constants
                // class.
                return TruCoreService.GetCommunityPublicKey(TelrivexCoreConstants.TelrivexArasCommunityId);
            }
        }

        /// <summary>
        /// Gets private key for Telrivex Aras free community.
        /// </summary>
        internal string FreeCommunityPrivateKey
        {
            get
            {
                return TruCoreService.GetCommunityPrivateKey(TelrivexCoreConstants.TelrivexArasCommunityId);
            }
        }

        /// <summary>
        /// Gets the FTP information from Telrivex Core.
        /// </summary>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception>
        internal TruCoreFtpInfo FtpInfo
        {
            get
            {
                // Each read makes a new service call and returns a new wrapper object, so callers
                // should keep the value rather than read the property again.
                return new TruCoreFtpInfo(TruCoreService.GetFTPConnectionInfo(false));
            }
        }

        /// <summary>
        /// Gets list of all users that belong to he current location (company).
        /// </summary>
        /// <returns>A list of TelriVex Core users (<see cref="TruCoreUser"/>).</returns>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception>
        public IList<TruCoreUser> GetAllUsers()
        {
            List<TruCoreUser> result = new List<TruCoreUser>();
            Aras.Webservices.TruCore.UserBE[] wsUsers = TruCoreService.GetLocationUsers();
            // A null user list from the service gives an empty list, not null.
            if (wsUsers != null)
            {
                foreach (Aras.Webservices.TruCore.UserBE user in wsUsers)
                {
                    result.Add(new TruCoreUser(this, user));
                }
            }
            return result;
        }

        /// <summary>
        /// Deactivates a TelriVex Core user by its ID.
        /// </summary>
        /// <param name="userId">The ID of the user.</param>
        /// <exception cref="TruCoreLocationException">When Aras Innovator can't do operations.</exception>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception> 
        public void DeactivateUser(int userId)
        {
            try
            {
                TruCoreService.DeactivateUser(userId);
            }
            catch (Exception ex)
            {
                // Only the message of the inner exception is kept. Its type and stack trace are
                // not chained into the new exception.
                throw new TruCoreLocationException(
                    "Error: failed to deactivate user with ID='" + userId + "'. Original exception: " + ex.Message);
            }
        }

        /// <summary>
        /// Changes the status of a TelriVex Core user.
        /// </summary>
        /// <param name="userId">The ID of the user whose status changes.</param>
        /// <param name="isActive">If set to <c>true</c> the user will be enabled, otherwise the user will be disabled.</param>
        /// <param name="adminId">The admin id - admin id is the current user's id (CurrentUserID for Aras).</param>
        /// <exception cref="TruCoreLocationException">When Aras Innovator can't do operations.</exception>
        /// <exception cref="System.Web.Services.Protocols.SoapException">If request parameters are not valid.</exception> 
        private void ChangeStatus(int userId, bool isActive, int adminId)
        {
            // These exact strings are the status values the service accepts.
            string status = isActive ? "Active" : "Disable";
            int result;

            try
            {
                result = TruCoreService.UpdateUserStatus(userId, status, adminId);
            }
            catch (Exception exc)
            {
                // Transport or service exceptions are wrapped with the original as the inner
                // exception, while a non-zero return code is reported separately below.
                throw new TruCoreLocationException(string.Format(CultureInfo.InvariantCulture, 
                    "Error: failed to update status of the user with ID='{0}' to '{1}'", 
                    userId, status), exc);
            }

            // Only zero counts as success for a status update.
            if (result != 0)
            {
                throw new TruCoreLocationException(string.Format(CultureInfo.InvariantCulture, 
                    "Error: the result returned from the web service method 'UpdateUserStatus(admin_id='{0}', status='{1}') was '{2}'", 
                    adminId, status, result));
            }
        }
        #endregion
    }
}
