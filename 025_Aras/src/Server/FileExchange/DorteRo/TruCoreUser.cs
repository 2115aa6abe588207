/*
 * Represents one service user at a location, reuses the location's proxy, and creates the
 * transaction and trading-partner wrappers, which reuse the same proxy. Downloads go from listing
 * available transactions, to picking one by id, to updating its recipient status. Uploads start
 * with CreateNewUploadTransaction or GetUploadTransaction and end with
 * SendUploadCompleteNotification on the returned transaction. Partner calls send this user's Id
 * and treat a service result of -1 as success, throwing TruCoreUserException otherwise.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Aras.Net;
using Aras.Webservices.TruCore;

namespace Aras.Server.FileExchange.DorteRo
{
    public class TruCoreUser: TruCoreBase
    {
        /// <summary>
        /// Appended to the parameter name, giving messages such as "recipients list can't be null".
        /// </summary>
        private const String RecepientsListErrorMessage = " list can't be null";
        private readonly UserBE _user;

        internal TruCoreUser(ITruCoreLocation location, UserBE user):base(location.TruCoreService)
        {
            Location = location;
            _user = user;
        }

        public ITruCoreLocation Location { get; private set; }

        public Int32 Id { get { return _user.UserID; } }

        public String UserName { get { return _user.UserName; } }

        public String FirstName { get { return _user.FirstName; } }

        public String LastName { get { return _user.LastName; } }

        public String MiddleName { get { return _user.MiddleName; } }

        public String Title { get { return _user.TitleName; } }

        public String Phone { get { return _user.Phone; } }

        public String Email { get { return _user.Email; } }

        public String Fax { get { return _user.Fax; } }

        public String StatusName { get { return _user.StatusName; } }

        public IList<TruCoreTransaction> GetAvailableTransactionsForDownload()
        {
            var txns = new List<TruCoreTransaction>();
            // A null service result gives an empty list.
            var telrivexTxns = TruCoreService.GetAvailableTransactions(Id);
            if (telrivexTxns != null)
            {
                txns.AddRange(telrivexTxns.Select(txn => new TruCoreTransaction(this, txn)));
            }
            return txns;
        }

        public TruCoreTransaction GetDownloadTransaction(String transactionId)
        {
            // Fetches the full list on every call, then does an ordinal string match on Id.
            // Returns null when nothing matches.
            var txns = GetAvailableTransactionsForDownload();
            return txns == null
                       ? null
                       : txns.FirstOrDefault(txn => txn.Id == transactionId);
        }

        public IList<TruCoreTradingPartner> GetCurrentTradingPartners()
        {
            // Only UserId is set, so the service filters partners by this user alone.
            var param = new SenderFavouriteList
            {
                UserId = Id
            };
            var partners = TruCoreService.GetTradingPartners(param);
            // Unlike the transaction list, a null service result is not handled: Cast throws
            // ArgumentNullException, and any element that is not a SenderFavouriteList throws
            // InvalidCastException.
            return partners.Cast<SenderFavouriteList>()
                .Select(tradingPartner => new TruCoreTradingPartner(this, tradingPartner)).ToList();
        }

        public IList<TruCoreTradingPartner> GetTradingPartnersByIds(IList<Int32> idList)
        {
            if (idList == null)
            {
                throw new ArgumentException("List of trading parters ids can't be null");
            }
            IList<TruCoreTradingPartner> tradingPartners = new List<TruCoreTradingPartner>();
            var param = new SenderFavouriteList
            {
                UserId = Id
            };
            var partners = TruCoreService.GetTradingPartners(param);
            foreach (SenderFavouriteList tradingPartner in partners)
            {
                // Matches on the record's UserId field alone, whatever the partner type. The
                // filtering happens on the client after the full list is fetched.
                if (idList.Contains(tradingPartner.UserId))
                {
                    tradingPartners.Add(new TruCoreTradingPartner(this, tradingPartner));
                }
            }
            return tradingPartners;
        }

        public IList<TruCoreTradingPartner> GetPotentialTradingPartners(SearchCriteria criteria)
        {
            if (criteria == null)
            {
                throw new ArgumentException("Search criteria can't be null");
            }
            // The arguments are positional, so their order must match the service method's
            // parameters.
            var partners = TruCoreService.searchTradingPartners(Id, criteria.Project, criteria.Company, criteria.Location, criteria.Department,
                criteria.FirstName, criteria.LastName, criteria.Email, criteria.Phone);
            return partners.Cast<SenderFavouriteList>()
                .Select(tradingPartner => new TruCoreTradingPartner(this, tradingPartner)).ToList();
        }

        public void AddTradingPartners(RecipientInfo[] recipients)
        {
            if (recipients == null)
            {
                throw new ArgumentNullException("recipients");
            }
            if (recipients.Length == 0)
            {
                throw new ArgumentException("recipients" + RecepientsListErrorMessage);
            }
            var param = new SenderFavouriteList
            {
                UserId = Id
            };
            // The first recipient's type governs the whole call. Any later recipient of another
            // type throws partway through the loop, before the service is called.
            RecipientType type = recipients[0].RecipientType;
            switch (type)
            {
                case RecipientType.User:
                case RecipientType.Location:
                    param.RecipientType = type.ToString();
                    IList<String> usersIds = new List<String>();
                    foreach (RecipientInfo recipient in recipients)
                    {
                        if (recipient.RecipientType != type) throw new TruCoreUserException("All trading partners being added must have be of the same type");
                        usersIds.Add(recipient.RecipientId.ToString(CultureInfo.InvariantCulture));
                    }
                    // Sends the ids as one comma-separated string, so ids 5 and 17 become "5,17".
                    param.UserIDs = string.Join(",", usersIds.ToArray());
                    int result = TruCoreService.AddTradingPartners(param);
                    if (result != -1)
                    {
                        throw new TruCoreUserException("Error: web service method 'AddTradingPartner' returned - '" 
                            + result + "'");
                    }
                    break;
                default:
                    throw new TruCoreUserException("Not supported trading partner type - '" + type + "'");
            }
        }

        public void RemoveTradingPartners(RecipientInfo[] partners)
        {
            if (partners == null)
            {
                throw new ArgumentNullException("partners");
            }
            if (partners.Length == 0)
            {
                throw new ArgumentException("partners" + RecepientsListErrorMessage);
            }
            // Unlike AddTradingPartners, mixed partner types are allowed, because each entry
            // carries its own type id.
            IList<RecipientUserDetails> recipients = partners.Select(r => new RecipientUserDetails
                                                                             {
                                                                                 UserId = Id,
                                                                                 RecipientId = r.RecipientId,
                                                                                 RecipientTypeID = (int) r.RecipientType
                                                                             })
                .ToList();
            var result = TruCoreService.RemoveTradingPartners(recipients.ToArray());
            if (result != -1)
            {
                throw new TruCoreUserException(String.Format(CultureInfo.InvariantCulture,
                    "Error: web service method 'RemoveTradingPartner' returned - '{0}'", result));
            }
        }
        internal TruCoreTransaction CreateNewUploadTransaction(IList<RecipientInfo> recipients, Int32 daysToKeep,
            String comments)
        {
            if (recipients == null || recipients.Count == 0)
            {
                throw new TruCoreUserException("List of transaction recipients can't be empty");
            }
            // Any value outside 0 to 14 becomes 14, including negatives: 30 gives 14, -1 gives 14,
            // and 0 stays 0.
            if (daysToKeep > 14 || daysToKeep < 0)
            {
                daysToKeep = 14;
            }
            comments = comments ?? String.Empty;
            var vnList = TruCoreService.GetVNAvailableForLocation(Location.Id);
            // Picks the community whose id equals the configured constant. If the location has
            // none, null is passed to CreateNewTransaction.
            var vnArasCommunity = vnList.Cast<VirtualNetworkBE>().FirstOrDefault(
                vn => vn.VirtualNetworkID == TelrivexCoreConstants.TelrivexArasCommunityId);
            // Each id is the type's numeric value followed by the recipient id in decimal: type
            // value 2 with recipient 305 gives "2305", then 2305. Convert throws OverflowException
            // when the digits exceed Int32, and FormatException for a negative recipient id, such
            // as "2-5".
            var companyIds = recipients
                .Select(r => Convert.ToInt32(((int)r.RecipientType).ToString(CultureInfo.InvariantCulture) + 
                    r.RecipientId.ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture))
                .ToList();
            var txnId = TruCoreService.CreateNewTransaction(Id, companyIds.ToArray(), new Int32[0],
                vnArasCommunity, comments, daysToKeep);
            // The service returns only an id, so the wrapper is built in upload mode.
            return new TruCoreTransaction(this, txnId);
        }

        internal TruCoreTransaction GetUploadTransaction(String transactionId)
        {
            String txId;
            try
            {
                txId = TruCoreService.GetTransactionReferenceNumber(transactionId);
            }
            catch (Exception ex)
            {
                // Only the message of the original exception is kept in the new exception.
                throw new TruCoreUserException(ex.Message);
            }
            // An empty or null reference number from the service gives null instead of a
            // transaction.
            return String.IsNullOrEmpty(txId) 
                ? null 
                : new TruCoreTransaction(this, transactionId);
        }
    }
}
