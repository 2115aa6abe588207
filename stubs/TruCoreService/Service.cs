// Stand-in for the outside TruCore exchange web service (Service.asmx), with the operations that
// part 025's provider calls. Each call names its location through the licenseInfo SOAP header; the
// answers come from the state in Store.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Serialization;
using Aras.Webservices.TruCore;

namespace TruCoreStub
{
    [WebService(Namespace = Ns)]
    [WebServiceBinding(Name = "ServiceSoap", Namespace = Ns)]
    [XmlInclude(typeof(BusinessEntity))]
    [XmlInclude(typeof(VirtualNetworkBE))]
    public class Service : WebService
    {
        private const string Ns = "http://autoweb.net/";

        public licenseInfo licenseInfoValue;

        /// <summary>The location whose licence the request carries.</summary>
        private Location Caller()
        {
            string license = licenseInfoValue == null ? null : licenseInfoValue.license;
            Location location = Store.Locations.FirstOrDefault(l => l.License == license);
            if (location == null)
            {
                throw new SoapException("No location is registered for this license", SoapException.ClientFaultCode);
            }
            return location;
        }

        private static UserBE ToUserBE(User u)
        {
            Location l = Store.FindLocation(u.LocationId);
            return new UserBE
            {
                UserID = u.Id, UserName = u.Name, FirstName = u.First, LastName = u.Last, TitleName = u.Title,
                Email = u.Email, StatusName = u.Status, PublicKey = u.PublicKey, LocationID = l.Id, LocationName = l.Name,
                CompanyID = l.CompanyId, CompanyName = l.CompanyName
            };
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetLocationDetails", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public LocationBE GetLocationDetails()
        {
            lock (Store.Lock)
            {
                Location l = Caller();
                return new LocationBE
                {
                    LocationID = l.Id, LocationName = l.Name, CompanyId = l.CompanyId, CompanyName = l.CompanyName,
                    City = l.City, ZipCode = l.Zip, AddressLine1 = l.Address, UserCount = Store.Users.Count(u => u.LocationId == l.Id)
                };
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetLocationUsers", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("GetLocationUsersResult")]
        public UserBE[] GetLocationUsers()
        {
            lock (Store.Lock)
            {
                Location l = Caller();
                return Store.Users.Where(u => u.LocationId == l.Id).Select(ToUserBE).ToArray();
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetServiceUserId", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public int GetServiceUserId()
        {
            lock (Store.Lock)
            {
                return Caller().ServiceUserId;
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetServiceUserPublicKey", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetServiceUserPublicKey()
        {
            lock (Store.Lock)
            {
                return Store.FindUser(Caller().ServiceUserId).PublicKey;
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetFTPConnectionInfo", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public FTPConnectionInfo GetFTPConnectionInfo(bool IsANX)
        {
            lock (Store.Lock)
            {
                Location l = Caller();
                return new FTPConnectionInfo
                {
                    LocationId = l.Id, HostName = l.FtpHost, Username = l.FtpUser, Password = l.FtpPassword,
                    UploadDirectory = l.FtpUpload, DownloadDirectory = l.FtpDownload
                };
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetVNAvailableForLocation", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public object[] GetVNAvailableForLocation(int locationid)
        {
            lock (Store.Lock)
            {
                Caller();
                Location l = Store.FindLocation(locationid);
                if (l == null)
                {
                    return new object[0];
                }
                return Store.Networks.Where(n => l.Networks.Contains(n.Id))
                    .Select(n => (object)new VirtualNetworkBE { VirtualNetworkID = n.Id, VirtualNetworkName = n.Name, LocationId = l.Id })
                    .ToArray();
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetCommunityPublicKey", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetCommunityPublicKey(int CommunityId)
        {
            return MemberNetwork(CommunityId).PublicKey;
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetCommunityPrivateKey", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetCommunityPrivateKey(int CommunityId)
        {
            return MemberNetwork(CommunityId).PrivateKey;
        }

        /// <summary>A network the calling location belongs to.</summary>
        private Network MemberNetwork(int id)
        {
            lock (Store.Lock)
            {
                Location l = Caller();
                Network n = Store.Networks.FirstOrDefault(x => x.Id == id);
                if (n == null || !l.Networks.Contains(id))
                {
                    throw new SoapException("The location is not a member of community " + id, SoapException.ClientFaultCode);
                }
                return n;
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "CreateNewTransaction", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string CreateNewTransaction(int senderId, int[] arrRecipientIds, int[] arrDepartmentIds, VirtualNetworkBE VirtualBE, string ConfirmComments, int maxFileDuration)
        {
            lock (Store.Lock)
            {
                Location l = Caller();
                User sender = Store.FindUser(senderId);
                if (sender == null || sender.LocationId != l.Id)
                {
                    throw new SoapException("Sender " + senderId + " is not a user of this location", SoapException.ClientFaultCode);
                }
                if (VirtualBE == null || !l.Networks.Contains(VirtualBE.VirtualNetworkID))
                {
                    throw new SoapException("No virtual network of the sender's location is given", SoapException.ClientFaultCode);
                }
                if (arrRecipientIds == null || arrRecipientIds.Length == 0)
                {
                    throw new SoapException("No recipients are given", SoapException.ClientFaultCode);
                }
                var txn = new Transaction
                {
                    Id = Guid.NewGuid().ToString("N"), Number = Store.NextNumber(), SenderId = senderId, NetworkId = VirtualBE.VirtualNetworkID,
                    Notes = ConfirmComments, KeepDays = maxFileDuration, Created = DateTime.UtcNow, Activity = DateTime.UtcNow
                };
                foreach (int code in arrRecipientIds)
                {
                    // The leading digit is the recipient type, the rest its id: 1101 is user 101.
                    string digits = code.ToString(CultureInfo.InvariantCulture);
                    var recipient = new Recipient { Type = digits[0] - '0', Id = int.Parse(digits.Substring(1), CultureInfo.InvariantCulture) };
                    if (!Store.UsersOf(recipient).Any())
                    {
                        throw new SoapException("Unknown recipient " + code, SoapException.ClientFaultCode);
                    }
                    txn.Recipients.Add(recipient);
                }
                Store.Transactions.Add(txn);
                return txn.Id;
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetTransactionReferenceNumber", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public string GetTransactionReferenceNumber(string transactionId)
        {
            lock (Store.Lock)
            {
                Caller();
                Transaction txn = Store.FindTransaction(transactionId);
                return txn == null ? string.Empty : txn.Number;
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetTransRecipients", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("GetTransRecipientsResult")]
        public RecipientUserDetails[] GetTransRecipients(string transactionID)
        {
            lock (Store.Lock)
            {
                Caller();
                Transaction txn = Store.FindTransaction(transactionID);
                if (txn == null)
                {
                    throw new SoapException("Unknown transaction " + transactionID, SoapException.ClientFaultCode);
                }
                var result = new List<RecipientUserDetails>();
                foreach (Recipient r in txn.Recipients)
                {
                    foreach (User u in Store.UsersOf(r))
                    {
                        Location l = Store.FindLocation(u.LocationId);
                        result.Add(new RecipientUserDetails
                        {
                            RecipientTypeID = Store.UserType, RecipientId = u.Id, UserId = u.Id, UserName = u.Name,
                            UserFirstName = u.First, UserLastName = u.Last, UserEmail = u.Email, PublicKey = u.PublicKey,
                            LocationId = l.Id, LocationName = l.Name, CompanyId = l.CompanyId, CompanyName = l.CompanyName,
                            VirtualNetworkID = txn.NetworkId
                        });
                    }
                }
                return result.ToArray();
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "AsyncUploadFileFTP", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public void AsyncUploadFileFTP(string transactionId, int userId, string[] filesName)
        {
            lock (Store.Lock)
            {
                Caller();
                Transaction txn = Store.FindTransaction(transactionId);
                if (txn == null || txn.SenderId != userId)
                {
                    throw new SoapException("Transaction " + transactionId + " was not sent by user " + userId, SoapException.ClientFaultCode);
                }
                // The files the sender has put on the FTP server become the transaction's files.
                foreach (string name in filesName ?? new string[0])
                {
                    if (!txn.Files.Contains(name))
                    {
                        txn.Files.Add(name);
                    }
                }
                txn.Activity = DateTime.UtcNow;
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "GetAvailableTransactions", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("GetAvailableTransactionsResult")]
        public TRUCoreTransaction[] GetAvailableTransactions(int userId)
        {
            lock (Store.Lock)
            {
                Caller();
                var result = new List<TRUCoreTransaction>();
                foreach (Transaction txn in Store.Transactions)
                {
                    string status;
                    txn.Statuses.TryGetValue(userId, out status);
                    // A transaction stays offered to a recipient until the recipient reports it received.
                    if (status == "RECEIVED" || !txn.Recipients.Any(r => Store.UsersOf(r).Any(u => u.Id == userId)))
                    {
                        continue;
                    }
                    User sender = Store.FindUser(txn.SenderId);
                    bool expired = DateTime.UtcNow > txn.Created.AddDays(txn.KeepDays);
                    int index = 0;
                    result.Add(new TRUCoreTransaction
                    {
                        Transaction = new FileEntity
                        {
                            TransactionID = txn.Id, TransactionReferenceNumber = txn.Number, Notes = txn.Notes, ActivityDateTime = txn.Activity,
                            TransactionStatus = status ?? (txn.Files.Count == 0 ? "PENDING" : "SENT"),
                            SenderId = sender.Id, SenderName = sender.First + " " + sender.Last, NoOfFiles = txn.Files.Count
                        },
                        TransactionFileParameters = txn.Files.Select(f => (object)new FileEntity { TransactionFileId = ++index, FileName = f, TransactionID = txn.Id }).ToArray(),
                        IsDownloadable = txn.Files.Count > 0 && !expired,
                        VirtualNetworkId = txn.NetworkId
                    });
                }
                return result.ToArray();
            }
        }

        [WebMethod]
        [SoapHeader("licenseInfoValue")]
        [SoapDocumentMethod(Ns + "UpdateTransRecipientStatus", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public int UpdateTransRecipientStatus(string transactionID, string transactionStatus, int recipientID, string notes)
        {
            lock (Store.Lock)
            {
                Caller();
                Transaction txn = Store.FindTransaction(transactionID);
                // -1 is success; 1 an unknown transaction, 2 a user who is no recipient, 3 an unknown status.
                if (txn == null)
                {
                    return 1;
                }
                if (!txn.Recipients.Any(r => Store.UsersOf(r).Any(u => u.Id == recipientID)))
                {
                    return 2;
                }
                if (transactionStatus != "DELIVERED" && transactionStatus != "RECEIVED")
                {
                    return 3;
                }
                txn.Statuses[recipientID] = transactionStatus;
                txn.Activity = DateTime.UtcNow;
                return -1;
            }
        }
    }
}
