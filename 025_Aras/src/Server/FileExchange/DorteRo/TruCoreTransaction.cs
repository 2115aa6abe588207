/*
 * Wraps one file-exchange transaction in either download or upload mode, and the constructor used
 * fixes the mode. A download transaction comes from a service record and exposes its details,
 * files and recipient status updates. An upload transaction has only an id, from TruCoreUser's
 * create or lookup calls, and is used to send the upload-complete notification. Mode-guarded
 * methods quietly do nothing or return empty lists in the wrong mode.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using Aras.Net;
using Aras.Webservices.TruCore;

namespace Aras.Server.FileExchange.DorteRo
{
    public class TruCoreTransaction: TruCoreBase
    {
        /// <summary>
        /// Stays null in upload mode, so properties that read it without a mode check throw
        /// NullReferenceException there.
        /// </summary>
        private readonly TRUCoreTransaction _transaction;
        private readonly TruCoreUser _user;
        private readonly FileExchangeTxnType _transactionType;

        internal TruCoreTransaction(TruCoreUser userName, TRUCoreTransaction txn)
            : base(userName.TruCoreService)
        {
            _transaction = txn;
            // The id comes from the record, so GetDownloadTransaction can match it against a
            // caller's id string.
            Id = txn.Transaction.TransactionID;
            _user = userName;
            _transactionType = FileExchangeTxnType.Download;
        }

        internal TruCoreTransaction(TruCoreUser userName, String txnId) : base(userName.TruCoreService)
        {
            Id = txnId;
            _user = userName;
            _transactionType = FileExchangeTxnType.Upload;
        }

        public String Id { get; private set; }

        public String TransactionNumber { get { return _transaction.Transaction.TransactionReferenceNumber; } }

        public String Status { get { return _transaction.Transaction.TransactionStatus; } }

        public int CommunityId
        {
            get
            {
                // Uploads have no record to read the community from, so they report 0.
                return _transactionType != FileExchangeTxnType.Download
                           ? 0
                           : _transaction.VirtualNetworkId;
            }
        }

        public String SenderName { get { return _transaction.Transaction.SenderName; } }

        public String Comments { get { return _transaction.Transaction.Notes; } }

        public DateTime LastActivity { get { return _transaction.Transaction.ActivityDateTime; } }

        public Boolean IsDownloadable
        {
            // The mode check comes first, so the null record of an upload is never touched.
            get {return (_transactionType == FileExchangeTxnType.Download) && _transaction.IsDownloadable;}
        }

        public IList<String> GetFileNames()
        {
            IList<String> names = new List<String>();
            // An upload returns an empty list rather than reading the null record.
            if (_transactionType == FileExchangeTxnType.Download)
            {
                var files = _transaction.TransactionFileParameters;
                foreach (FileEntity file in files) names.Add(file.FileName);
            }
            return names;
        }

        public IList<FileInfo> GetFilesInfo()
        {
            IList<FileInfo> filesInfo = new List<FileInfo>();
            if (_transactionType == FileExchangeTxnType.Download)
            {
                var files = _transaction.TransactionFileParameters;
                foreach (FileEntity file in files) filesInfo.Add(new FileInfo(file));
            }
            return filesInfo;
        }

        internal void UpdateStatus(TransactionStatus status, String notes)
        {
            if (_transactionType == FileExchangeTxnType.Download)
            {
                notes = notes ?? String.Empty;
                // The service receives the enum member's name upper-cased with invariant culture.
                string telrivexStatus = status.ToString().ToUpper(CultureInfo.InvariantCulture);
                int result = TruCoreService.UpdateTransRecipientStatus(Id, telrivexStatus, _user.Id, notes);
                // The service signals success with -1. Any other code throws and reports the
                // transaction, user and status. In upload mode the whole update is skipped.
                if (result != -1)
                {
                    throw new TruCoreTransactionException(String.Format(CultureInfo.InvariantCulture,
                        "Error: web service method 'UpdateTransRecipientStatus' (txn='{0}'; user='{1}'; " +
                        "status='{2}') returned error code '{3}'", Id, _user.Id, status, result));
                }
            }
        }

        internal void SendUploadCompleteNotification(IList<String> fileNames)
        {
            // The copy is made before the mode check, so a null fileNames throws
            // ArgumentNullException in either mode.
            List<String> files = new List<string>(fileNames);
            if (_transactionType == FileExchangeTxnType.Upload)
            {
                // Reports the uploaded file names for this transaction id and the user's id.
                TruCoreService.AsyncUploadFileFTP(Id, _user.Id, files.ToArray());
            }
        }

        /// <summary>
        /// Reads only Id, so it works in both modes.
        /// </summary>
        internal XmlNode GetRecipientsInfo()
        {
            var doc = WindowsAuthenticationHelper.CreateXmlDocument();
            doc.LoadXml("<actual_recipients />");
            RecipientUserDetails[] recipients = TruCoreService.GetTransRecipients(Id);
            foreach (RecipientUserDetails recipient in recipients)
            {
                // Recipients of any type other than User get no element.
                if (recipient.RecipientTypeID == (int)RecipientType.User)
                {
                    XmlElement recipientToAdd = doc.CreateElement("user");
                    recipientToAdd.SetAttribute("id", recipient.UserId.ToString(CultureInfo.InvariantCulture));
                    recipientToAdd.SetAttribute("first_name", recipient.UserFirstName);
                    recipientToAdd.SetAttribute("last_name", recipient.UserLastName);
                    recipientToAdd.SetAttribute("company_name", recipient.CompanyName);
                    recipientToAdd.SetAttribute("company_id", recipient.CompanyId.ToString(CultureInfo.InvariantCulture));
                    recipientToAdd.SetAttribute("location_name", recipient.LocationName);
                    recipientToAdd.SetAttribute("location_id", recipient.LocationId.ToString(CultureInfo.InvariantCulture));
                    recipientToAdd.SetAttribute("email", recipient.UserEmail);
                    if (doc.DocumentElement != null) doc.DocumentElement.AppendChild(recipientToAdd);
                }
            }
            // Returns the root element, which is an empty actual_recipients when no User recipient
            // exists.
            return doc.DocumentElement;
        }

    }
}
