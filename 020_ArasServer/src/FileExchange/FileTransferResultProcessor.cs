using System.Collections.Generic;

namespace Aras.Server.FileExchange
{
internal class FileTransferResultProcessor
{
    #region Private fields
    private static readonly Dictionary<string, object> SyncLocks = new Dictionary<string, object>();

    private readonly Aras.IOM.Item _request;
    private readonly Utils _utils;
    private readonly Aras.FileExchange.IFileExchangeService _service;
    #endregion

    #region Interface method
    /// <summary>
    /// Processes a file transfer result - updates file transaction(s) and the whole file transaction as needed
    /// </summary>
    /// <param name="inDom">In XmlDocument</param>
    /// <param name="outDom">Out XmlDocument</param>
    internal static void Process(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom)
    {
        Aras.Server.Core.XmlProxy.MakeBorders(outDom);

        var processor = new FileTransferResultProcessor(inDom);
        processor.DoProcess();
    }
    #endregion

    #region Construction
    /// <summary>
    /// Constructor
    /// </summary>
    /// <param name="inDom">In XmlDocument</param>
    private FileTransferResultProcessor(System.Xml.XmlNode inDom)
    {
        _utils = new Utils();
        _request = _utils.Innovator.newItem();
        _request.loadAML(inDom.OuterXml);

        string serviceProviderName = _request.getProperty("service_provider");
        try
        {
            _service = FileExchangeServiceFactory.CreateExchangeService(serviceProviderName);
        }
        catch(System.Exception)
        {
            // The factory's exception is replaced, and the message carries the whole request XML
            // to identify the provider.
            string errorMessage = string.Format(System.Globalization.CultureInfo.InvariantCulture, "Unsupported service provider - {0}", inDom.OuterXml);
            throw new System.NotSupportedException(errorMessage);
        }
    }
    #endregion

    #region Private methods
    /// <summary>
    /// Processes the file transfer result - updates the corresponding file transaction/whole file transaction ('FileExchangeTxnState'/'FileExchangeTxn') as needed.
    /// </summary>
    private void DoProcess()
    {
        // Compared ignoring case, so "upload" and "Upload" both count as an upload.
        bool isUploadTxn = string.Compare(_request.getProperty("txn_type"), FileExchangeTxnType.Upload.ToString(), System.StringComparison.OrdinalIgnoreCase) == 0;

        Aras.IOM.Item relationships = _request.getRelationships("FileExchangeTxnState");
        bool hasFileStates = relationships.getItemCount() > 0;

        if (hasFileStates)
        {
            // Update corresponding file transaction and, if needed, the whole transaction on
            //    a single file transfer outcome (success/failure, including in/upload results)
            Aras.IOM.Item relationship = relationships.getItemByIndex(0);

            var synchronizedFileIds = new Dictionary<string, string>();
            string error = relationship.getProperty("error", null); // error message reported for the file, if any
            string status = relationship.getProperty("status", string.Empty);
            // An in-progress report updates only this file's state and returns before the
            // completion check, so the provider is not notified.
            if (string.Compare(status, ExchangeStatus.InProgress.ToString(), System.StringComparison.OrdinalIgnoreCase) == 0)
            {
                _utils.UpdateFileExchangeStatus(_request, null, ExchangeStatus.InProgress, true, null); // still pending/in progress
                return;
            }

            // Downloads are never single-file transactions here, while uploads always are.
            bool isSingleFileTxn = false;
            string fileId = null; // newly generated exported/downloaded file_id(can be empty)
            string fileName = null; // resulting exported/downloaded file_name(can be empty)
            if (isUploadTxn)
            {
                // uploads are keyed by file_id
                fileName = relationship.getProperty("file_id");
                fileId = relationship.getProperty("file_name");
                isSingleFileTxn = true;
            }
            else
            {
                fileName = relationship.getProperty("file_name");
                // in case of export/download, let's see what we've got related to the file
                fileId = relationship.getProperty("file_id");
                string fileSize = relationship.getProperty("file_size");
                string fileType = relationship.getProperty("file_type");
                string mimeType = relationship.getProperty("mimetype");
                string checksum = relationship.getProperty("file_checksum");

                // create the new file
                try
                {
                    // A failure to create the File item does not abort processing. It is recorded
                    // as this file's error, so the transaction can still reach a final, failed
                    // status.
                    CreateFileItem(fileId, fileName, fileSize, fileType, mimeType, checksum);
                }
                catch(System.Exception ex)
                {
                    error = ex.Message;
                    status = ExchangeStatus.ErrorOccurred.ToString();
                }
            }
            // The map holds exactly one entry, the file from this report.
            synchronizedFileIds.Add(fileName, fileId);

            Dictionary<string, string> filesErrors = null;
            if (!string.IsNullOrEmpty(error))
            {
                filesErrors = new Dictionary<string, string>();
                // The error is keyed by the state's own file_id property.
                filesErrors.Add(relationship.getProperty("file_id"), error);
            }

            // mark the transaction if the file turned out to be the only/last one (even if it failed)
            ExchangeStatus exchangeStatus = ExchangeStatus.Success;
            // Any status other than ErrorOccurred, ignoring case, is recorded as Success for this
            // file.
            if (string.Compare(status, ExchangeStatus.ErrorOccurred.ToString(), System.StringComparison.OrdinalIgnoreCase) == 0)
            {
                exchangeStatus = ExchangeStatus.ErrorOccurred;
            }

            _utils.UpdateFileExchangeStatus(_request, synchronizedFileIds, exchangeStatus, isSingleFileTxn, filesErrors);
        }
        else // (no file states - transaction completion)
        {
            // A failed completion report marks the transaction failed and returns before the lock,
            // so no package is made and the provider is not called.
            if (string.Compare(_request.getProperty("txn_status"), ExchangeStatus.ErrorOccurred.ToString(), System.StringComparison.OrdinalIgnoreCase) == 0)
            {
                // mark the whole transaction as failed
                _utils.UpdateFileExchangeTxn(_request, null, ExchangeStatus.ErrorOccurred, true, _request.getProperty("error"), -1);
                return;
            }
        }

        // check if the transaction is done - synchronized per database
        bool needNotifyProvider = false;
        // With file states this placeholder is replaced through the ref argument of
        // DoNeedUpdateTxn with the freshly read transaction and its states. Otherwise the request
        // itself stands for the transaction.
        Aras.IOM.Item fileExchangeTxn = hasFileStates ? _utils.Innovator.newItem() : _request;
        // Stays ErrorOccurred unless the result is exactly Success, ignoring case, so any other
        // status reports failure.
        ExchangeStatus ts = ExchangeStatus.ErrorOccurred;
        // One lock object per database serializes the "is the whole transaction done" check.
        // Without it, two file results arriving together could both see every state finished and
        // both update and notify the provider.
        lock(GetSyncObject())
        {
            // With file states, the transaction is reloaded inside the lock so this check sees
            // states written by other results. Without file states, the reported txn_status is
            // taken as is. A null result means nothing to update and no notification.
            string result = hasFileStates ? DoNeedUpdateTxn(ref fileExchangeTxn) : fileExchangeTxn.getProperty("txn_status");
            if(result != null)
            {
                needNotifyProvider = true;
                if (string.Compare(result, ExchangeStatus.Success.ToString(), System.StringComparison.OrdinalIgnoreCase) == 0)
                {
                    ts = ExchangeStatus.Success;
                }
                string propsError = null;
                if (hasFileStates)
                {
                    if(ts == ExchangeStatus.ErrorOccurred)
                    {
                        propsError = "Failures transferring some of the transaction files";
                    }
                }
                else
                {
                    // Without file states, the error text comes from the request itself.
                    propsError = _request.getProperty("error");
                }

                try
                {
                    // A failed status update is only logged, so the provider is still notified.
                    _utils.UpdateFileExchangeTxn(_request, null, ts, true, propsError, -1);
                }
                catch(System.Exception ex) // log the failure
                {
                    string logMessage = "Failed to set 'FileExchangeTxn' statuses to '" + ts.ToString() + "' on transaction with ID='" + _request.getID() + ": " + ex.Message;
                    if (!string.IsNullOrEmpty(propsError))
                    {
                        logMessage = logMessage + ";  (Original error: " + propsError + ")";
                    }
                    LogDebugMessage(logMessage);
                }
            }
        }

        if (needNotifyProvider)
        {
            SendAfterTransferAllNotification(isUploadTxn, ts, hasFileStates, fileExchangeTxn);
        }
    }

    /// <summary>
    /// Sends the transaction completion notification to the provider - if not an upload, creates a new 'FileExchangePackage' for the downloaded/exported files
    /// </summary>
    /// <param name="isUploadTxn">True if this is an upload transaction</param>
    /// <param name="ts">Transaction status</param>
    /// <param name="hasFileStates">True if this transaction has states for the contained files</param>
    /// <param name="fileExchangeTxn">'FileExchangeTxn' item</param>
    private void SendAfterTransferAllNotification(bool isUploadTxn, ExchangeStatus ts, bool hasFileStates, Aras.IOM.Item fileExchangeTxn)
    {
        try
        {
            // create a 'FileExchangePackage' for successful exports/downloads
            Aras.IOM.Item fileExchangePackage = null;
            // A package is built only for downloads in which every file succeeded. Uploads and
            // failed downloads never get one.
            if (!isUploadTxn && ts == ExchangeStatus.Success)
            {
                fileExchangePackage = CreateNewPackage(fileExchangeTxn);
            }

            // call the provider just in case we have got some files to transfer
            if (hasFileStates)
            {
                try
                {
                    _service.AfterTransferAllNotification(_request);

                    // link the transaction to the package
                    if (fileExchangePackage != null)
                    {
                        // The transaction is linked to the package only after the provider call
                        // succeeds. If that call throws, the package is deleted instead.
                        _utils.UpdateFileExchangeTxn(fileExchangeTxn, fileExchangePackage, ExchangeStatus.NotStarted, false, null, -1);
                    }
                }
                catch(System.Exception ex)
                {
                    try
                    {
                        if (!isUploadTxn && fileExchangePackage != null)
                        {
                            // Deleting the package undoes its creation so no orphan package
                            // remains after a failed notification. A delete failure is only
                            // logged, and the provider's exception is still the one rethrown.
                            DeletePackage(fileExchangePackage);
                        }
                    }
                    catch(System.Exception delEx)
                    {
                        string logMessage = "Failed to delete 'FileExchangePackage' with ID='" + fileExchangePackage.getID() + "': " + delEx.Message + "; (Original error: " + ex.Message + ")";
                        LogDebugMessage(logMessage);
                    }
                    // Rethrown so the outer handler marks the transaction ErrorOccurred.
                    throw;
                }
            }
        }
        catch(System.Exception ex) // log the failure, then rethrow
        {
            try
            {
                // Any failure while notifying marks the whole transaction failed. The original
                // exception is still rethrown afterwards, even if this update also fails.
                _utils.UpdateFileExchangeTxn(_request, null, ExchangeStatus.ErrorOccurred, true, ex.Message, -1);
            }
            catch(System.Exception newEx) // log the double failure, then rethrow the original error
            {
                string logMessage = "Failed to set 'FileExchangeTxn' statuses to '" + ExchangeStatus.ErrorOccurred.ToString() + "' on transaction with ID='" + _request.getID() + ": " + newEx.Message + ";  (Original error: " + ex.Message + ")";
                LogDebugMessage(logMessage);
            }
            throw;
        }
    }

    /// <summary>
    /// Checks if the transaction must be updated or not (whether all its file transactions are done or not) and fills out the returned values accordingly
    /// </summary>
    /// <param name="fileExchangeTxn">Receives the 'FileExchangeTxn' item</param>
    /// <returns>Corresponding 'txn_status' if an update is necessary, null otherwise</returns>
    private string DoNeedUpdateTxn(ref Aras.IOM.Item fileExchangeTxn)
    {
        Aras.IOM.Item payload = _utils.Innovator.newItem("FileExchangeTxn", "get");
        // The transaction is read with its FileExchangeTxnState relationships, one level deep, and
        // only the listed properties. The status and file_id of each state feed the completion
        // check and the package links.
        payload.setAttribute("config_path", ".|FileExchangeTxnState");
        payload.setAttribute("select", "txn_number,txn_status,service_provider,data,comments,|status,file_id");
        payload.setAttribute("levels", "1");
        payload.setID(_request.getID());
        fileExchangeTxn = payload.apply();
        if(fileExchangeTxn.isError())
        {
            string logMessage = string.Format(
                    System.Globalization.CultureInfo.InvariantCulture,
                    "Error in Aras.Server.FileExchange.FileTransferResultProcessor.updateTxnIfNeeded(): {0}",
                    fileExchangeTxn.getErrorString());
            LogDebugMessage(logMessage);
            throw new System.ApplicationException(logMessage);
        }

        Aras.IOM.Item relationships = fileExchangeTxn.getRelationships("FileExchangeTxnState");
        int cnt = relationships.getItemCount();
        bool hasErrors = false;
        for (int i = 0; i < cnt; i++)
        {
            Aras.IOM.Item relationship = relationships.getItemByIndex(i);
            string status = relationship.getProperty("status");
            // A single InProgress or NotStarted state means the transaction is unfinished, so the
            // rest of the states are not checked.
            if (string.Compare(status, ExchangeStatus.InProgress.ToString(), System.StringComparison.OrdinalIgnoreCase) == 0 ||
                string.Compare(status, ExchangeStatus.NotStarted.ToString(), System.StringComparison.OrdinalIgnoreCase) == 0)
            {
                return null; // something's still pending
            }

            if (string.Compare(status, ExchangeStatus.ErrorOccurred.ToString(), System.StringComparison.OrdinalIgnoreCase) == 0)
            {
                hasErrors = true;
            }
        }

        // if we got here - that means the request is done - only need to check if we need to update it
        string currentStatus = fileExchangeTxn.getProperty("txn_status");
        // A transaction whose stored status already matches the outcome is left alone. This keeps
        // a later duplicate or concurrent result from updating it again and re-notifying the
        // provider.
        if((string.Compare(currentStatus, ExchangeStatus.ErrorOccurred.ToString(), System.StringComparison.OrdinalIgnoreCase) == 0 && hasErrors) ||
            (string.Compare(currentStatus, ExchangeStatus.Success.ToString(), System.StringComparison.OrdinalIgnoreCase) == 0 && !hasErrors))
        {
            return null; // the transaction has been already updated
        }

        // All states are final here. One ErrorOccurred state is enough to fail the whole
        // transaction.
        if (!hasErrors)
        {
            return ExchangeStatus.Success.ToString();
        }

        return ExchangeStatus.ErrorOccurred.ToString();
    }

    /// <summary>
    /// Creates a "File" item from the file info passed - on export/download
    /// </summary>
    /// <param name="fileId">Newly generated file ID on the provider's side</param>
    /// <param name="fileName">Filename with no path</param>
    /// <param name="fileSize">Size of the file</param>
    /// <param name="fileType">File extension, dot excluded</param>
    /// <param name="mimeType">Type of file</param>
    /// <param name="checksum">Checksum - used to verify file integrity in transfer</param>
    private void CreateFileItem(string fileId, string fileName, string fileSize, string fileType, string mimeType, string checksum)
    {
        Aras.IOM.Item createdFile;
        // New files get the permission named FileInPackage. That permission's ID is read from the
        // get result.
        Aras.IOM.Item permission = _utils.Innovator.newItem("Permission", "get");
        permission.setProperty("name", "FileInPackage");

        createdFile = permission.apply();
        string permissionId = createdFile.getID();

        //Use default vault
        Aras.IOM.Item defaultVault = _utils.GetUserDefaultVaultUrl();
        Aras.IOM.Item vaultLocation = _utils.Innovator.newItem("Located", "add");
        vaultLocation.setProperty("related_id", defaultVault.getID());

        createdFile = _utils.Innovator.newItem("File", "add");
        createdFile.setID(fileId);
        createdFile.setProperty("filename", fileName);
        createdFile.setProperty("file_size", fileSize);
        createdFile.setProperty("file_type", fileType);
        createdFile.setProperty("mimetype", mimeType);
        createdFile.setProperty("checksum", checksum);
        createdFile.setProperty("permission_id", permissionId);
        createdFile.addRelationship(vaultLocation);


        //The system has to set transaction explicitly because some normal non-transactional XMLProcessing need
        // such feature to work properly.
        Aras.Server.Core.InnovatorDatabase initCurrentDb = _utils.Cco.DB.InnDatabase;
        Aras.Server.Core.InnovatorDatabase currentDb = null;
        try
        {
            // The opened connection is made the current database so that apply runs inside the
            // explicit transaction started on it. The finally block restores the previous database
            // and closes the connection whether or not the apply succeeded.
            currentDb = _utils.Cco.DB.GetDatabaseOrThrowException(Aras.Server.Core.DatabaseGetType.OpenConnection);
            _utils.Cco.DB.InnDatabase = currentDb;
            currentDb.BeginTransaction();
            createdFile = createdFile.apply();
            if (createdFile.isError())
            {
                // An error result is turned into an exception so the transaction is rolled back
                // and the caller sees the failure.
                throw new System.ApplicationException(createdFile.getErrorString());
            }
            currentDb.CommitTransaction();
        }
        catch(System.Exception)
        {
            currentDb.RollbackTransaction();
            throw;
        }
        finally
        {
            _utils.Cco.DB.InnDatabase = initCurrentDb;
            currentDb.CloseConnection();
        }
    }

    /// <summary>
    /// Creates a new 'FileExchangePackage' item for an export/download transaction
    /// </summary>
    /// <param name="fileExchangeTxn">'FileExchangeTxn' item</param>
    /// <returns>Created 'FileExchangePackage' item</returns>
    private Aras.IOM.Item CreateNewPackage(Aras.IOM.Item fileExchangeTxn)
    {
        #region Package creation
        // The time is UTC and uses hyphens in the time part, as in yyyy-MM-dd HH-mm-ss. The
        // existing comments come first, with no separator before the bracket.
        string description = string.Format(System.Globalization.CultureInfo.InvariantCulture,
                    "{0}[Downloaded from {1} on {2} (UTC) - File Exchange Transaction #: {3}]",
                    fileExchangeTxn.getProperty("comments"),
                    fileExchangeTxn.getProperty("service_provider"),
                    System.DateTime.UtcNow.ToString("yyyy-MM-dd HH-mm-ss", System.Globalization.CultureInfo.InvariantCulture),
                    fileExchangeTxn.getProperty("txn_number"));

        Aras.IOM.Item fileExchangePackage = _utils.Innovator.newItem("FileExchangePackage", "add");
        fileExchangePackage.setProperty("classification", "Download");
        fileExchangePackage.setProperty("description", description);

        // add relationships between the package and newly downloaded/exported files
        Aras.IOM.Item relationships = fileExchangeTxn.getRelationships("FileExchangeTxnState");
        int cnt = relationships.getItemCount();
        for (int i = 0; i < cnt; i++)
        {
            Aras.IOM.Item relationshipPackage = _utils.Innovator.newItem("FileExchangePackageFile", "add");
            // Every state's file is linked. The caller only gets here on full success, so each
            // state refers to a file created from a download result.
            relationshipPackage.setProperty("related_id", relationships.getItemByIndex(i).getProperty("file_id"));
            fileExchangePackage.addRelationship(relationshipPackage);
        }
        #endregion
        #region Package saving
        Aras.Server.Core.InnovatorDatabase initCurrentDb = _utils.Cco.DB.InnDatabase;
        Aras.Server.Core.InnovatorDatabase currentDb = null;
        try
        {
            // Same pattern as the file creation: the package and its file links are saved in one
            // explicit transaction and roll back together.
            currentDb = _utils.Cco.DB.GetDatabaseOrThrowException(Aras.Server.Core.DatabaseGetType.OpenConnection);
            _utils.Cco.DB.InnDatabase = currentDb;
            currentDb.BeginTransaction();
            Aras.IOM.Item createdFileExchangePackage = fileExchangePackage.apply();
            if (createdFileExchangePackage.isError())
            {
                throw new System.ApplicationException(createdFileExchangePackage.getErrorString());
            }
            currentDb.CommitTransaction();
            
            return createdFileExchangePackage;
        }
        catch(System.Exception)
        {
            currentDb.RollbackTransaction();
            throw;
        }
        finally
        {
            _utils.Cco.DB.InnDatabase = initCurrentDb;
            currentDb.CloseConnection();
        }
        #endregion
    }

    /// <summary>
    /// Deletes a 'FileExchangePackage' item when we roll back newly created file exchange packages
    /// </summary>
    /// <param name="fileExchangePackage">'FileExchangePackage' item</param>
    private void DeletePackage(Aras.IOM.Item fileExchangePackage)
    {
        #region Package deletion
        Aras.IOM.Item apiPayload = _utils.Innovator.newItem("FileExchangePackage", "delete");
        apiPayload.setID(fileExchangePackage.getID());

        Aras.Server.Core.InnovatorDatabase initCurrentDb = _utils.Cco.DB.InnDatabase;
        Aras.Server.Core.InnovatorDatabase currentDb = null;
        try
        {
            // Deletion runs in its own explicit transaction on a fresh connection, like creation.
            currentDb = _utils.Cco.DB.GetDatabaseOrThrowException(Aras.Server.Core.DatabaseGetType.OpenConnection);
            _utils.Cco.DB.InnDatabase = currentDb;
            currentDb.BeginTransaction();
            Aras.IOM.Item apiDeleteOutcome = apiPayload.apply();
            if (apiDeleteOutcome.isError())
            {
                throw new System.ApplicationException(apiDeleteOutcome.getErrorString());
            }
            currentDb.CommitTransaction();
        }
        catch(System.Exception)
        {
            currentDb.RollbackTransaction();
            throw;
        }
        finally
        {
            _utils.Cco.DB.InnDatabase = initCurrentDb;
            currentDb.CloseConnection();
        }
        #endregion
    }

    /// <summary>
    /// Returns a lock object for synchronizing "FileExchangeTxn"/"FileExchangeTxnState" on the same database
    /// </summary>
    private object GetSyncObject()
    {
        string dbName = _utils.Cco.DB.DatabaseName;

        // The shared dictionary is locked because the class is used from concurrent requests.
        // Entries are created once per database name and never removed, so the same name always
        // gets the same lock object.
        lock(SyncLocks)
        {
            if(!SyncLocks.ContainsKey(dbName))
            {
                // Added only when absent, so two calls for one database can never create different
                // lock objects.
                SyncLocks.Add(dbName, new object());
            }

            return SyncLocks[dbName];
        }
    }

    /// <summary>
    /// Utility method for logging a message
    /// </summary>
    /// <param name="msg">Message to be logged</param>
    private void LogDebugMessage(string msg)
    {
        _utils.LogDebugMessage("Aras.Server.FileExchange.FileTransferResultProcessor", msg);
    }
    #endregion
}
}
