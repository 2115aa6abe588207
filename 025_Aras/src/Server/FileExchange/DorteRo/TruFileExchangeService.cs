/*
 * Bridges Innovator file exchange transactions to a TruCore exchange service. An upload or
 * download is first set up as a transaction on the TruCore side, and its id is stored in the data
 * XML of an Innovator FileExchangeTxn. A later start call reads that id back and asks vault
 * servers to move the pending files. StartFileExchangeTxn and AfterTransferAllNotification
 * therefore depend on the txn_id written by SetupFileExchangeUpload or SetupFileExchangeDownload.
 * The TruCore user is resolved once from identity mappings and cached in _user, and the
 * license-derived location is shared by every request and disposed with the service. Failures are
 * wrapped in TruExchangeServiceException, and the Innovator transaction is marked ErrorOccurred
 * when a vault request fails.
 */
#define CODE_ANALYSIS

using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;

using System.Xml;
using Aras.FileExchange;
using Aras.IOM;
using Aras.Net;
using Aras.Server;

namespace Aras.Server.FileExchange.DorteRo
{
    /// <summary>
    /// Holds one Innovator connection, the helper built on it and the location for its whole
    /// lifetime; Dispose releases only the location.
    /// </summary>
    public class TruFileExchangeService : IFileExchangeService, IDisposable
    {
        /// <summary>
        /// Serves as both the default and the upper limit of the keep period sent when an upload
        /// transaction is created in CreateTelrivexTxn.
        /// </summary>
        private const int KeepDaysMax = 14;
        /// <summary>
        /// Multiplied by 1000 before being passed as the timeout argument of each vault request,
        /// giving 100000.
        /// </summary>
        private const int DefaultVaultTimeout = 100;

        private readonly Innovator _innovator;
        private readonly TruCoreLocation _location;
        private readonly IServerConnection _serverConnection;
        private readonly Utils _utils;
        /// <summary>
        /// Cache for the resolved TruCore user; it stays null until GetTruCoreUser first succeeds,
        /// and after that every lookup returns it without querying again.
        /// </summary>
        private TruCoreUser _user;

        public TruCoreUser User
        {
            get
            {
                // GetTruCoreUser returns the cached value once it is set, so only the first read
                // queries Innovator. A failed resolution throws and leaves the cache null, so the
                // next read tries again.
                _user = GetTruCoreUser();
                return _user;
            }
        }

        public TruCoreLocation Location
        {
            get { return _location; }
        }

        /// <summary>
        /// Builds the IOM helpers first and then derives the location from the license XML. Any
        /// failure while loading that XML or creating the location is rethrown as
        /// TruExchangeServiceException, with the original as inner exception.
        /// </summary>
        public TruFileExchangeService(string additionalLicenseData, IServerConnection connection, System.Uri innovatorServerUrl)
        {
            _serverConnection = connection;
            _innovator = IomFactory.CreateInnovator(_serverConnection);

            _utils = new Utils(_innovator, _serverConnection, innovatorServerUrl);

            try
            {
                var document = WindowsAuthenticationHelper.CreateXmlDocument();
                document.LoadXml(additionalLicenseData);

                // Only the inner XML of additional_license_data/data is passed on; when that node
                // is missing, the location receives an empty string instead of failing here.
                XmlNode featureLicenseInfoNode = document.SelectSingleNode("additional_license_data/data");
                string featureLicenseInfo = (featureLicenseInfoNode != null) ? featureLicenseInfoNode.InnerXml : string.Empty;

                _location = new TruCoreLocation(featureLicenseInfo);
            }
            catch (Exception e)
            {
                throw new TruExchangeServiceException("Failed to connect to Telrivex server. Please report the problem to your system administrator", e);
            }
        }

        /// <summary>
        /// Creates the TruCore upload transaction before the Innovator FileExchangeTxn, so the
        /// remote id is known when the Innovator record is written. data must be an XmlDocument,
        /// because the cast below throws InvalidCastException for any other type.
        /// </summary>
        public Item SetupFileExchangeUpload(Item fileExchangePackage, object data)
        {
            if (data == null)
            {
                throw new ArgumentException("Passed data can't be null");
            }

            if (fileExchangePackage == null)
            {
                throw new ArgumentException("fileExchangePackage data can't be null", nameof(fileExchangePackage));
            }

            // A package with no FileExchangePackageFile relationships is rejected before anything
            // is created remotely.
            Item files = fileExchangePackage.getRelationships("FileExchangePackageFile");
            int filesCount = files.getItemCount();

            if (filesCount == 0)
            {
                throw new ArgumentException("The package '" + fileExchangePackage.getProperty("pkg_number")
                    + "' does not have any files");
            }

            var doc = (XmlDocument)data;

            TruCoreTransaction truTxn = null;
            try
            {
                // Any failure here, including a bad recipient attribute, is wrapped with the
                // package number so the caller sees which package failed.
                truTxn = CreateTelrivexTxn(doc);
            }
            catch (Exception e)
            {
                string errorMessage = "Failed to create TruCore transaction for the package '" + fileExchangePackage.getProperty("pkg_number") + "': " + e.Message;
                throw new TruExchangeServiceException(errorMessage, e);
            }

            ICollection<Item> vaultFileList = _utils.GetPkgFilesInfo(fileExchangePackage);

            // The requested recipients are copied as they are into specified_recipients, next to
            // the recipient info reported by the TruCore transaction, so the Innovator record
            // keeps both.
            XmlNode receipts = doc.SelectSingleNode("/data/recipients");

            XmlDocument addDoc = WindowsAuthenticationHelper.CreateXmlDocument();
            addDoc.LoadXml("<data />");

            // The data XML gets a data root holding txn_id, specified_recipients and the imported
            // recipients node; StartFileExchangeTxn and the post-transfer notifications read
            // /data/txn_id back from it.
            XmlElement addNode = addDoc.CreateElement("txn_id");
            addNode.InnerText = truTxn.Id;
            addDoc.DocumentElement.AppendChild(addNode);

            addNode = addDoc.CreateElement("specified_recipients");
            addNode.InnerXml = (receipts != null) ? receipts.InnerXml : string.Empty;
            addDoc.DocumentElement.AppendChild(addNode);

            // ImportNode with a deep copy is needed because the recipients node belongs to another
            // document and cannot be appended directly.
            XmlNode txnRecipients = addDoc.ImportNode(truTxn.GetRecipientsInfo(), true);
            addDoc.DocumentElement.AppendChild(txnRecipients);

            // The Innovator transaction is built from the package's vault file info, with the
            // comments text as user notes, or null notes when no comments node was sent.
            return _utils.CreateFileExchangeTxn(vaultFileList, fileExchangePackage, FileExchangeTxnType.Upload,
                addDoc.OuterXml, GetUserNotes(doc));
        }

        /// <summary>
        /// Starts or retries a transfer. Only states still NotStarted or ErrorOccurred are
        /// collected, so states that already succeeded are not sent again. The TruCore transaction
        /// is found through the txn_id stored during setup.
        /// </summary>
        public void StartFileExchangeTxn(Item fileExchangeTransaction)
        {
            if (fileExchangeTransaction == null)
            {
                throw new ArgumentException("FileExchangeTransaction data can't be null",
                    nameof(fileExchangeTransaction));
            }

            string data = fileExchangeTransaction.getProperty("data");
            XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
            doc.LoadXml(data);

            XmlNode txnIdNode = doc.SelectSingleNode("/data/txn_id");
            if (txnIdNode == null)
            {
                throw new ArgumentException("No transaction id specified for the transaction");
            }

            string truTxnId = txnIdNode.InnerText;
            string txnType = fileExchangeTransaction.getProperty("txn_type");

            // txn_type is compared case-sensitively with Upload here; any other value, including
            // Download, looks up a download transaction.
            TruCoreTransaction truTxn = txnType == FileExchangeTxnType.Upload.ToString()
                ? User.GetUploadTransaction(truTxnId)
                : User.GetDownloadTransaction(truTxnId);

            //Get not processed(successful) files:
            Item innovatorFiles = fileExchangeTransaction.getRelationships("FileExchangeTxnState");

            //for upload: dictionary<vault_file_id,FileExchangeTxnState_id>
            //for download: dictionary<FileExchangeTxnState_id,vault_file_name>
            IDictionary<string, string> innovatorFileIDsAndInnFilesIDs = new Dictionary<string, string>();
            // The map's key differs by type: for upload the vault file id maps to the state id,
            // and for download the state id maps to the file name. Dictionary.Add throws
            // ArgumentException if two pending states share a key.
            int fileCount = innovatorFiles.getItemCount();
            for (int i = 0; i < fileCount; i++)
            {
                Item item = innovatorFiles.getItemByIndex(i);
                string status = item.getProperty("status");
                if (status == ExchangeStatus.ErrorOccurred.ToString() //if FileExchangeTxnState status is "not completed due to an error"
                    || status == ExchangeStatus.NotStarted.ToString())//if FileExchangeTxnState status is "not started"
                {
                    if (txnType == FileExchangeTxnType.Upload.ToString())
                    {
                        innovatorFileIDsAndInnFilesIDs.Add(item.getProperty("file_id"), item.getID());
                    }
                    else
                    {
                        innovatorFileIDsAndInnFilesIDs.Add(item.getID(), item.getProperty("file_name"));
                    }
                }
            }

            // A download hands the pending map straight to DownloadFiles; the vault file lookup
            // below applies to uploads only.
            if (txnType == FileExchangeTxnType.Download.ToString())
            {
                DownloadFiles(
                    fileExchangeTransaction.getID(),
                    truTxn,
                    innovatorFileIDsAndInnFilesIDs);
                return;
            }

            //get from vault only failed files
            ICollection<Item> failedFiles = _utils.GetFileInfoForIDs(string.Join(",", innovatorFileIDsAndInnFilesIDs.Keys.ToArray()));
            // Keys are joined into a comma-separated id list, so two pending files with ids A and
            // B give "A,B". An empty result means nothing is left to retry, and that is reported
            // as an error.
            if (failedFiles.Count == 0)
            {
                string errorMessage = "The FileExchangeTxn '" + fileExchangeTransaction.getProperty("txn_number") + "' (ID='"
                    + fileExchangeTransaction.getID() + "') could not be retried as it has no failed file transfers associated with it";
                throw new TruExchangeServiceException(errorMessage);
            }

            // UploadFiles receives the same map so that each vault file can be matched back to its
            // FileExchangeTxnState id.
            UploadFiles(
                fileExchangeTransaction,
                truTxn,
                failedFiles,
                innovatorFileIDsAndInnFilesIDs);
        }

        /// <summary>
        /// Sets up an Innovator download transaction for an existing TruCore download transaction
        /// named by /data/txn_id. No package is involved, so null is passed for it.
        /// </summary>
        public Item SetupFileExchangeDownload(object data)
        {
            if (data == null)
            {
                throw new ArgumentException("Passed data can't be null", nameof(data));
            }

            var doc = (XmlDocument)data;

            XmlNode txnIdNode = doc.SelectSingleNode("/data/txn_id");
            if (txnIdNode == null)
            {
                throw new ArgumentException("No transaction id specified for the download transaction");
            }

            string truTxnId = txnIdNode.InnerText;
            // An empty txn_id element is rejected separately from a missing one, and the whole
            // input XML goes into the message.
            if (string.IsNullOrEmpty(truTxnId))
            {
                throw new ArgumentException("Passed data does not contain required transaction ID: " + doc.OuterXml);
            }

            // A null result means the id is unknown to the server or cannot be downloaded by the
            // resolved user.
            TruCoreTransaction truTxn = User.GetDownloadTransaction(truTxnId);
            if (truTxn == null)
            {
                throw new ArgumentException("Downloadable transaction with ID='" + truTxnId
                    + "' either does not exist on Telrivex server or can't be downloaded by the user");
            }

            IList<string> fileNames = truTxn.GetFileNames();
            IList<Item> fileItems = new List<Item>();
            // File items are only built in memory, each with a filename, one per name the TruCore
            // transaction reports, and then handed to the helper that creates the transaction.
            foreach (string fileName in fileNames)
            {
                Item file = _innovator.newItem("File");
                file.setProperty("filename", fileName);
                fileItems.Add(file);
            }

            XmlDocument addDoc = WindowsAuthenticationHelper.CreateXmlDocument();
            addDoc.LoadXml("<data />");

            XmlElement addTxnPartnerNode = addDoc.CreateElement("txn_id");
            addTxnPartnerNode.InnerText = truTxnId;
            addDoc.DocumentElement.AppendChild(addTxnPartnerNode);

            // Only txn_id is stored in data here, unlike the upload setup, which also stores
            // recipient information.
            return _utils.CreateFileExchangeTxn(fileItems, null,
                FileExchangeTxnType.Download, addDoc.OuterXml, GetUserNotes(doc));
        }

        /// <summary>
        /// Runs after all transfers end. txn_type is compared ignoring case, and any value other
        /// than Upload is handled as a download.
        /// </summary>
        public void AfterTransferAllNotification(Item fileExchangeTransaction)
        {
            if (fileExchangeTransaction == null)
            {
                throw new System.ArgumentException("FileExchangeTransaction data can't be null",
                    nameof(fileExchangeTransaction));
            }

            if (string.Compare(fileExchangeTransaction.getProperty("txn_type"), FileExchangeTxnType.Upload.ToString(),
                StringComparison.OrdinalIgnoreCase) == 0)
            {
                SendPostAllUploadNotification(fileExchangeTransaction);
            }
            else
            {
                SendPostAllDownloadNotification(fileExchangeTransaction);
            }
        }

        /// <summary>
        /// Rereads txn_status and data from the server instead of trusting the passed item, so the
        /// status checked is the stored one.
        /// </summary>
        private void SendPostAllDownloadNotification(Item fileExchangeTxn)
        {
            Item txn = _innovator.newItem("FileExchangeTxn", "get");
            txn.setID(fileExchangeTxn.getID());
            txn.setAttribute("select", "txn_status, data");
            txn = txn.apply();

            if (txn.isError())
            {
                throw new TruExchangeServiceException(txn.getErrorString());
            }

            // Nothing is reported unless the whole transaction ended in Success; any other status
            // returns silently.
            if (string.Compare(txn.getProperty("txn_status"), ExchangeStatus.Success.ToString(),
                StringComparison.OrdinalIgnoreCase) != 0)
            {
                return;
            }

            string txnDataXml = txn.getProperty("data");

            XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();

            doc.LoadXml(txnDataXml);
            XmlNode txnIdNode = doc.SelectSingleNode("/data/txn_id");
            if (txnIdNode != null)
            {
                string truTxnId = txnIdNode.InnerText;

                try
                {
                    TruCoreTransaction truTxn = User.GetDownloadTransaction(truTxnId);

                    // Delivered is posted before Received, each with its own UTC timestamp in
                    // invariant culture. If either update throws, only its message is carried into
                    // the new TruExchangeServiceException.
                    string notes = string.Format(CultureInfo.InvariantCulture, "Delivered on {0}",
                        new object[] { DateTime.UtcNow.ToString("yyyy-MM-dd HH-mm-ss", CultureInfo.InvariantCulture) });
                    truTxn.UpdateStatus(TransactionStatus.Delivered, notes);

                    notes = string.Format(CultureInfo.InvariantCulture, "Received on {0}",
                        DateTime.UtcNow.ToString("yyyy-MM-dd HH-mm-ss", CultureInfo.InvariantCulture));
                    truTxn.UpdateStatus(TransactionStatus.Received, notes);
                }
                catch (Exception ex)
                {
                    throw new TruExchangeServiceException(ex.Message);
                }
            }
            else
            {
                // A successful transaction whose data has no txn_id is treated as an argument
                // error rather than skipped.
                throw new System.ArgumentException("No transaction id specified for the download transaction");
            }
        }

        /// <summary>
        /// Sends the upload-complete notice to the TruCore transaction once the transaction's
        /// stored status is Success.
        /// </summary>
        private void SendPostAllUploadNotification(Item innTransaction)
        {
            //Get the full transaction document
            Item txn = _utils.GetTxnWithRequiredInfo(innTransaction.getID());

            if (string.Compare(txn.getProperty("txn_status"), ExchangeStatus.Success.ToString(),
                StringComparison.OrdinalIgnoreCase) != 0)
            {
                return;
            }

            // Every FileExchangeTxnState row is listed whatever its own status, because the
            // overall Success check above is the only filter.
            IList<string> fileNames = new List<string>();

            Item txnFileList = txn.getRelationships("FileExchangeTxnState");
            int cnt = txnFileList.getItemCount();
            for (int i = 0; i < cnt; i++)
            {
                fileNames.Add(txnFileList.getItemByIndex(i).getProperty("file_name"));
            }

            string txnDataXml = txn.getProperty("data");

            XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
            doc.LoadXml(txnDataXml);
            XmlNode txnIdNode = doc.SelectSingleNode("/data/txn_id");
            if (txnIdNode != null)
            {
                string truTxnId = txnIdNode.InnerText;

                try
                {
                    TruCoreTransaction truTxn = User.GetUploadTransaction(truTxnId);

                    // A failure here keeps only the original exception's message in the rethrown
                    // one.
                    truTxn.SendUploadCompleteNotification(fileNames);
                }
                catch (Exception ex)
                {
                    throw new TruExchangeServiceException(String.Format(CultureInfo.CurrentCulture, "Failed to send 'UploadComplete' notification to Telrivex: {0}", ex.Message));
                }
            }
            else
            {
                throw new System.ArgumentException("No transaction id specified for the upload transaction");
            }
        }

        /// <summary>
        /// Builds the recipient list and keep period from the request XML and creates the upload
        /// transaction for the resolved user. This runs before the Innovator transaction is
        /// created, so a throw here stops setup before any Innovator record exists.
        /// </summary>
        private TruCoreTransaction CreateTelrivexTxn(XmlDocument doc)
        {
            XmlNode keepNode = doc.SelectSingleNode("/data/keep");
            // keep defaults to KeepDaysMax when no keep node is sent.
            int keep = KeepDaysMax;
            if (keepNode != null)
            {
                // TryParse sets keep to 0 on failure, so the check falls back to KeepDaysMax: "30"
                // becomes 14, "7" stays 7 and "abc" becomes 14. Only the upper bound is clamped,
                // so "-3" passes through as -3.
                if (!int.TryParse(keepNode.InnerText, out keep) || keep > KeepDaysMax)
                {
                    keep = KeepDaysMax;
                }
            }

            string comment = GetUserNotes(doc);

            XmlNode recipients = doc.SelectSingleNode("/data/recipients");
            if (recipients == null)
            {
                throw new TruExchangeServiceException("No trading partners specified for the upload transaction");
            }

            // A recipients node with no recipient children is treated the same as a missing node.
            XmlNodeList txnRecipients = recipients.SelectNodes("recipient");
            if (txnRecipients == null || txnRecipients.Count == 0)
            {
                throw new TruExchangeServiceException("No trading partners specified for the upload transaction");
            }

            IList<RecipientInfo> receivers = new List<RecipientInfo>();
            foreach (XmlElement txnRecipient in txnRecipients)
            {
                // Each recipient needs numeric type and id attributes. GetAttribute returns an
                // empty string for a missing attribute, int.Parse rejects that with
                // FormatException, and SetupFileExchangeUpload wraps the error. The type number is
                // cast to RecipientType as it is.
                var type = (RecipientType)int.Parse(txnRecipient.GetAttribute("type"), NumberStyles.Integer, CultureInfo.InvariantCulture);
                int id = int.Parse(txnRecipient.GetAttribute("id"), NumberStyles.Integer, CultureInfo.InvariantCulture);
                receivers.Add(new RecipientInfo(type, id));
            }

            // Reading User here may resolve and cache the TruCore user for the first time.
            return User.CreateNewUploadTransaction(receivers, keep, comment);
        }

        /// <summary>
        /// Returns the text of /data/comments, or null when that node is absent; it is used both as
        /// the TruCore comment and as the Innovator user notes.
        /// </summary>
        private static string GetUserNotes(XmlDocument doc)
        {
            XmlNode comment = doc.SelectSingleNode("/data/comments");
            if (comment != null)
            {
                return comment.InnerText;
            }

            return null;
        }

        /// <summary>
        /// Maps the current Innovator user to a TruCore user id through IdentityToTruCoreUser rows.
        /// It tries the user's alias identities first and then the identities returned by the
        /// getidentitylist action, and in each pass the first matching row in result order wins.
        /// </summary>
        private TruCoreUser GetTruCoreUser()
        {
            if (_user != null)
            {
                return _user;
            }

            // All mapping rows are fetched unfiltered, and an error result ends the lookup with a
            // message saying no users are associated.
            Item itmIdentityToTruCoreUsers = _innovator.newItem("IdentityToTruCoreUser", "get");
            Item itmIdentityToTruCoreUserResult = itmIdentityToTruCoreUsers.apply();

            if (itmIdentityToTruCoreUserResult.isError())
            {
                throw new TruExchangeServiceException("There is no users associated with the Feature License");
            }

            int cntIdentityToTruCoreUserResults = itmIdentityToTruCoreUserResult.getItemCount();

            //Consider user aliases while determining Identity for the user:
            Item itmUserAliases = _innovator.newItem("Alias", "get");
            // Alias rows of the current user whose related_id is set supply the identity ids
            // matched in the first pass.
            itmUserAliases.setAttribute("select", "related_id(id), from_date, end_date");
            itmUserAliases.setProperty("source_id", _innovator.getUserID());
            itmUserAliases.setPropertyAttribute("related_id", "condition", "is not null");
            itmUserAliases = itmUserAliases.apply();
            IList<string> userIdentityIDs = new List<string>();
            for (int i = 0; i < itmUserAliases.getItemCount(); i++)
            {
                userIdentityIDs.Add(itmUserAliases.getItemByIndex(i).getRelatedItemID());
            }

            string trucoreuserId = "";
            // The first mapping row whose identityid is among the alias identities supplies
            // trucoreuserid, and later matches are ignored.
            for (int i = 0; i < cntIdentityToTruCoreUserResults; i++)
            {
                Item itmIdentityToTruCoreUser = itmIdentityToTruCoreUserResult.getItemByIndex(i);
                string currentIdentityId = itmIdentityToTruCoreUser.getProperty("identityid");
                if (userIdentityIDs.Contains(currentIdentityId))
                {
                    trucoreuserId = itmIdentityToTruCoreUser.getProperty("trucoreuserid");
                    break;
                }
            }

            // Fallback when no alias matched: the getidentitylist action's Result text is read
            // from the SOAP body, and the mapping rows are scanned again against it.
            if (string.IsNullOrEmpty(trucoreuserId))
            {
                XmlDocument user_identityOutputDoc = WindowsAuthenticationHelper.CreateXmlDocument();
                XmlDocument user_identitySoapDoc = WindowsAuthenticationHelper.CreateXmlDocument();
                _serverConnection.CallAction("getidentitylist", user_identityOutputDoc, user_identitySoapDoc);
                var xmlNm = new XmlNamespaceManager(user_identitySoapDoc.NameTable);
                xmlNm.AddNamespace("SOAP-ENV", "http://schemas.xmlsoap.org/soap/envelope/");
                // The text is split on commas only, so each id has to equal a row's identityid
                // exactly to match.
                string[] Identities = user_identitySoapDoc.SelectSingleNode("SOAP-ENV:Envelope/SOAP-ENV:Body/Result", xmlNm)
                    .InnerText.Split(new[] { ',' });
                trucoreuserId = string.Empty;

                for (int i = 0; i < cntIdentityToTruCoreUserResults; i++)
                {
                    Item itmIdentityToTruCoreUser = itmIdentityToTruCoreUserResult.getItemByIndex(i);
                    string currentIdentityId = itmIdentityToTruCoreUser.getProperty("identityid");
                    if (Identities.Contains(currentIdentityId))
                    {
                        trucoreuserId = itmIdentityToTruCoreUser.getProperty("trucoreuserid");
                        break;
                    }
                }
            }

            // Still empty after both passes means no mapping row covers any of the user's
            // identities.
            if (string.IsNullOrEmpty(trucoreuserId))
            {
                throw new TruExchangeServiceException("Can't find any Telrivex user associated with the current Innovator user");
            }

            // trucoreuserid has to be an integer string; the location resolves it, and a null
            // result is reported together with the id.
            _user = _location.GetUser(int.Parse(trucoreuserId, NumberStyles.Integer, CultureInfo.InvariantCulture));
            if (_user == null)
            {
                throw new TruExchangeServiceException(
                    "Telrivex hosting system does not contain user with ID " + trucoreuserId);
            }

            return _user;
        }

        /// <summary>
        /// Groups the files by the first non-stale vault each is located in and sends one upload
        /// request per vault. The first vault that fails marks the Innovator transaction
        /// ErrorOccurred and throws, so vaults later in the loop get no request.
        /// </summary>
        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId = "Aras.Server.FileExchange.DorteRo.Utils.UpdateFileExchangeTxn(Aras.IOM.Item,Aras.Server.FileExchange.DorteRo.ExchangeStatus,System.String,System.Uri,Aras.Server.HttpHeaderData)")]
        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId = "Aras.Server.FileExchange.DorteRo.Utils.UpdateFileExchangeTxn(System.String,Aras.Server.FileExchange.DorteRo.ExchangeStatus,System.String,System.Uri,Aras.Server.HttpHeaderData)")]
        private void UploadFiles(Item innTransaction, TruCoreTransaction truTransaction, IEnumerable<Item> files, IDictionary<string, string> innLinks)
        {
            // Need to send files to servers that will actually uploading it
            // Sort files by vaults ID to optimize speed
            var filesByVaults = new Dictionary<string, List<Item>>();
            foreach (Item file in files)
            {
                // The grouping key is a vault id, which SendUploadRequestToVault resolves again to
                // find that vault's URL pattern.
                string vaultID = Utils.GetFirstNotStaleVault(file, file.getRelationships("Located"));

                if (!filesByVaults.ContainsKey(vaultID))
                {
                    filesByVaults.Add(vaultID, new List<Item>());
                }

                filesByVaults[vaultID].Add(file);
            }

            //Go through the created vault server list and send send files to them
            string errorMessage = string.Empty;
            foreach (string vaultUrl in filesByVaults.Keys)
            {
                List<Item> filesInVault = filesByVaults[vaultUrl];
                var dictFiles = new Dictionary<string,Item>();
                foreach (Item file in filesInVault)
                {
                    string stateId;
                    string fileID = file.getID();
                    // innLinks maps vault file id to state id, so the map sent to the vault is
                    // keyed by state id, which becomes rel_file_id in the request.
                    innLinks.TryGetValue(fileID, out stateId);
                    dictFiles.Add(stateId, file);
                }
                try
                {
                    SendUploadRequestToVault(innTransaction, truTransaction, dictFiles);
                }
                catch (Exception e)
                {
                    string message = String.Format(CultureInfo.CurrentCulture, "Error sending upload request to the vault with ID='{0}': {1}", vaultUrl, e.Message);
                    // Messages are separated by a new line when errorMessage already holds text.
                    if (!string.IsNullOrEmpty(errorMessage))
                    {
                        errorMessage += Environment.NewLine;
                    }

                    errorMessage += message;

                    try
                    {
                        // The status update is tried before throwing; if it fails too, its message
                        // is appended so the caller gets both errors.
                        _utils.UpdateFileExchangeTxn(innTransaction.getID(), ExchangeStatus.ErrorOccurred, errorMessage, null, null);
                    }
                    catch (TruExchangeServiceException e2)
                    {
                        message = String.Format(CultureInfo.CurrentCulture, "Failed to revert 'FileExchangeTxnState' statuses to '{0}' on transaction with ID='{1}' after upload request to the vault with ID='{2}' failed with the error '{3}': {4}",
                            ExchangeStatus.ErrorOccurred, innTransaction.getID(), vaultUrl, e.Message, e2.Message);
                        errorMessage = errorMessage + Environment.NewLine + message;
                    }

                    throw new TruExchangeServiceException(errorMessage);
                }
            }
        }

        /// <summary>
        /// Sends one download request for all pending files through the user's default vault. If
        /// that request throws TruExchangeServiceException, the Innovator transaction is marked
        /// ErrorOccurred and the method returns without rethrowing; only a failure of that status
        /// update is thrown.
        /// </summary>
        private void DownloadFiles(string innovatorTransactionId, TruCoreTransaction truTransaction, IDictionary<string, string> dictFiles)
        {
            // An empty map, which results when no state is NotStarted or ErrorOccurred, is
            // rejected here.
            if (dictFiles == null || dictFiles.Count == 0)
            {
                throw new TruExchangeServiceException("Files can't be null");
            }

            // IsDownloadable is checked before any request is built.
            if (!truTransaction.IsDownloadable)
            {
                throw new TruExchangeServiceException("This transaction with ID='" + truTransaction.Id + "' is not downloadable");
            }

            var errorMessage = string.Empty;

            try
            {
                // Only TruExchangeServiceException is caught below; any other exception from the
                // request propagates unchanged.
                SendDownloadRequestToTelrivexService(innovatorTransactionId, truTransaction.Id, dictFiles);
            }
            catch (TruExchangeServiceException e1)
            {
                errorMessage += e1.Message;

                try
                {
                    _utils.UpdateFileExchangeTxn(innovatorTransactionId, ExchangeStatus.ErrorOccurred, errorMessage, null, null);
                }
                catch (Exception e2)
                {
                    throw new TruExchangeServiceException("Failed to set 'FileExchangeTxn' status to 'ErrorOccurred' on transaction with ID='" + innovatorTransactionId + "' after download request to the user's default vault failed with the error '" + errorMessage + "': " + e2.Message);
                }
            }
        }

        /// <summary>
        /// Adds each pair as an attribute on the root element, and pairs are skipped when the
        /// document has no root. SetAttributeNode replaces an existing attribute of the same name.
        /// </summary>
        private static void AddAttributeToXmlDocument(
            XmlDocument doc, Dictionary<string, string> dictionary)
        {
            foreach (KeyValuePair<string, string> pair in dictionary)
            {
                XmlAttribute attribute = doc.CreateAttribute(pair.Key);
                attribute.Value = pair.Value;

                if (doc.DocumentElement != null)
                {
                    doc.DocumentElement.SetAttributeNode(attribute);
                }
            }
        }

        /// <summary>
        /// Appends each pair as a child element of root with the value as its text; empty values
        /// give empty elements, such as srv_user and files, that later steps fill in.
        /// </summary>
        private static void AddNodeToXmlDocument(
            XmlDocument doc, XmlNode root, Dictionary<string, string> dictionary)
        {
            foreach (KeyValuePair<string, string> pair in dictionary)
            {
                XmlElement element = doc.CreateElement(pair.Key);
                element.InnerText = pair.Value;

                root.AppendChild(element);
            }
        }

        //This method sends request to the TruCore AO with a list of product files that should be uploaded
        //to the trading partners selected by user when sending files in Innovator
        private void SendUploadRequestToVault(Item innTransaction, TruCoreTransaction truTransaction, Dictionary<string, Item> dictFiles)
        {
            // The request carries the location's FTP settings and community keys, the TruCore
            // transaction id and one file entry per dictFiles pair, all under a FileExchange root
            // with action UPLOAD.
            TruCoreFtpInfo ftpInfo = _location.FtpInfo;

            XmlDocument xml = WindowsAuthenticationHelper.CreateXmlDocument();
            xml.LoadXml(string.Format(CultureInfo.InvariantCulture, "<{0}/>", "FileExchange"));

            var attributes = new Dictionary<string, string>
            {
                { "action", FileExchangeTxnType.Upload.ToString().ToUpperInvariant() },
                { "service", "Aras.TelrivexTRUAras" },
                { "fex_txn_id", innTransaction.getID() }
            };
            AddAttributeToXmlDocument(xml, attributes);

            var nodes = new Dictionary<string, string>
            {
                { "txn_id", truTransaction.Id },
                { "user_name", ftpInfo.UserName },
                { "user_pwd", ftpInfo.Password },
                { "host", ftpInfo.Host },
                { "upload_dir", ftpInfo.UploadDirectory },
                { "download_dir", ftpInfo.DownloadDirectory },
                { "free_comunity_private_key", _location.FreeCommunityPrivateKey },
                { "free_comunity_public_key", _location.FreeCommunityPublicKey },
                { "srv_user", string.Empty },
                { "files", string.Empty }
            };
            AddNodeToXmlDocument(xml, xml.DocumentElement, nodes);

            // srv_user and files were created empty above and are found again by name so they can
            // be filled in.
            XmlNode root = xml.DocumentElement.SelectSingleNode("srv_user");

            nodes = new Dictionary<string, string>
            {
                { "id", _location.ServiceUserId.ToString(CultureInfo.CurrentCulture) },
                { "public_key", _location.ServiceUserPublicKey }
            };
            AddNodeToXmlDocument(xml, root, nodes);

            foreach (KeyValuePair<string,Item> file in dictFiles)
            {
                root = xml.DocumentElement.SelectSingleNode("files");

                XmlNode fileNode = xml.CreateElement("file");
                root.AppendChild(fileNode);

                // rel_file_id carries the FileExchangeTxnState id, tying each file in the request
                // to its Innovator state row.
                nodes = new Dictionary<string, string>
                {
                    { "file_id", file.Value.getID() },
                    { "file_name", file.Value.getProperty("filename") },
                    { "rel_file_id", file.Key}
                };
                AddNodeToXmlDocument(xml, fileNode, nodes);
            }

            string vaultUrlSearchPattern = string.Empty;
            Item vaultServerItem = _innovator.newItem();
            foreach (var tempFile in dictFiles)
            {
                // The URL pattern comes from the first file's first non-stale vault. Every
                // entry in dictFiles shares the vault it was grouped under.
                Item located = tempFile.Value.getRelationships("Located");
                string groupVaultId = Utils.GetFirstNotStaleVault(tempFile.Value, located);
                for (int i = 0; i < located.getItemCount(); i++)
                {
                    if (located.getItemByIndex(i).getRelatedItemID() == groupVaultId)
                    {
                        vaultServerItem = located.getItemByIndex(i).getRelatedItem();
                        break;
                    }
                }
                vaultUrlSearchPattern = vaultServerItem.getProperty("vault_url_pattern");
                break;
            }

            // Sent with the PostFileExchangeRequest operation and a timeout argument of 100 × 1000
            // = 100000. The SOAP reply is loaded as AML so that an error inside it is detected
            // through isError.
            XmlDocument soapResult =
            _utils.SendAsycRequestToTelrivexService(vaultUrlSearchPattern, xml.OuterXml,
                "PostFileExchangeRequest", DefaultVaultTimeout * 1000);
            Item soapResultItem = _innovator.newItem();
            soapResultItem.loadAML(soapResult.OuterXml);
            if (soapResultItem.isError())
            {
                throw new TruExchangeServiceException(String.Format("File exchange (upload) request to the vault server '{0}' with id='{1}' failed: {2}", vaultUrlSearchPattern, vaultServerItem.getID(), soapResultItem.getErrorString()));
            }
        }

        /// <summary>
        /// Builds the same request shape as the upload path but with action DOWNLOAD and without
        /// srv_user; each file entry holds only the file name and the state id.
        /// </summary>
        private void SendDownloadRequestToTelrivexService(string innovatorTransactionId, string truTransactionId, IEnumerable<KeyValuePair<string, string>> dictFiles)
        {
            TruCoreFtpInfo ftpInfo = _location.FtpInfo;

            XmlDocument xml = WindowsAuthenticationHelper.CreateXmlDocument();
            xml.LoadXml(string.Format(CultureInfo.InvariantCulture, "<{0}/>", "FileExchange"));

            var attributes = new Dictionary<string, string>
            {
                { "action", FileExchangeTxnType.Download.ToString().ToUpperInvariant() },
                { "service", "Aras.TelrivexTRUAras" },
                { "fex_txn_id", innovatorTransactionId }
            };
            AddAttributeToXmlDocument(xml, attributes);

            var nodes = new Dictionary<string, string>
            {
                { "txn_id", truTransactionId },
                { "user_name", ftpInfo.UserName },
                { "user_pwd", ftpInfo.Password },
                { "host", ftpInfo.Host },
                { "upload_dir", ftpInfo.UploadDirectory },
                { "download_dir", ftpInfo.DownloadDirectory },
                { "free_comunity_private_key", _location.FreeCommunityPrivateKey },
                { "free_comunity_public_key", _location.FreeCommunityPublicKey },
                { "files", string.Empty }
            };
            AddNodeToXmlDocument(xml, xml.DocumentElement, nodes);

            foreach (KeyValuePair<string,string> file in dictFiles)
            {
                XmlNode root = xml.DocumentElement.SelectSingleNode("files");

                XmlNode fileNode = xml.CreateElement("file");
                root.AppendChild(fileNode);

                nodes = new Dictionary<string, string>
                {
                    { "file_name", file.Value },
                    { "rel_file_id", file.Key}
                };
                AddNodeToXmlDocument(xml, fileNode, nodes);
            }

            // A download goes to the user's default vault rather than to a vault chosen per file.
            Item vaultServerItem = _utils.GetUserDefaultVaultUrl();
            string vaultUrlSearchPattern = vaultServerItem.getProperty("vault_url_pattern");


            // An error reply throws, and DownloadFiles catches it and records it on the Innovator
            // transaction.
            XmlDocument soapResult =
                _utils.SendAsycRequestToTelrivexService(vaultUrlSearchPattern, xml.OuterXml,
                    "PostFileExchangeRequest", DefaultVaultTimeout * 1000);
            Item soapResultItem = _innovator.newItem();
            soapResultItem.loadAML(soapResult.OuterXml);
            if (soapResultItem.isError())
            {
                throw new TruExchangeServiceException(String.Format("File exchange (upload) request to the vault server '{0}' with id='{1}' failed: {2}", vaultUrlSearchPattern, vaultServerItem.getID(), soapResultItem.getErrorString()));
            }
        }

        #region IDisposable Members

        /// <summary>
        /// Releases the location through Dispose(true) and suppresses finalization.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the location is disposed here; the connection and the Innovator instance are left
        /// untouched.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_location != null)
            {
                _location.Dispose();
            }
        }

        #endregion
    }
}
