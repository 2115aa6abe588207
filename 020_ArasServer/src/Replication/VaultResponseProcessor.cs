/*
 * Handles the call a vault makes after replicating a file. It checks the subscription, loads the
 * request as an Item, and under a process-wide lock plus a database update lock on the
 * ReplicationTxn row confirms that the txn is still Pending. For a Completed report it sets the
 * target vault's Located row to the source's file_version, adding the row if needed and deleting
 * the source row for Move rules. It then passes the reported status to Utils.UpdateTxn. A separate
 * entry point, ProcessVaultAction, applies AML sent by a vault and appends the names of the
 * affected files to the response.
 */
using Aras.IOM;
using Aras.Server.Core;
using Aras.Server.Security;
using System;
using System.Collections.Generic;
using System.Xml;

namespace Aras.Server.Replication
{
    internal class VaultResponseProcessor
    {
        /// <summary>
        /// HTTP header whose value is handed to VaultServerHelper.EnsureAndSaveVaultToken.
        /// </summary>
        private const string VaultTokenHeader = "VAULTTOKEN";
        /// <summary>
        /// Static, so every instance in the process shares it; DoProcess holds it for the whole
        /// update, which lets only one report proceed at a time.
        /// </summary>
        internal static object SyncObject = new object();

        private readonly CallContext _cco;
        private readonly Innovator _innovator;
        /// <summary>
        /// The vault's report parsed into an Item; its id is the txn id, and its replication_status
        /// and error_msg are the values the vault sent.
        /// </summary>
        private readonly Item _request;

        //can be received from _transaction
        private Item _transaction;
        /// <summary>
        /// Loaded in DoProcess after the status check; UpdateFileLocated reads its id.
        /// </summary>
        private Item _file;

        /// <summary>
        /// Applies the AML in inDom. If the response has no fault, adds one File item with id and
        /// filename for each File that the request adds, creates or skips. The exact,
        /// case-sensitive action "VaultApplyItem" goes through ApplyItemInternal; any other action
        /// goes through ApplyAML.
        /// </summary>
        internal void ProcessVaultAction(XmlDocument inDom, XmlDocument outDom, string action)
        {
            XmlElement reqItemElem = _cco.XML.GetNotNullRequestItem(inDom);

            VaultServerHelper.EnsureAndSaveVaultToken(_cco.Utilities.HTTP_GETVAR(VaultTokenHeader));

            // Accumulate all IDs from 'File' nodes, after we process new files we will query the database to find out the files' names (to include them in the response)
            XmlNodeList addedFileItems = reqItemElem.ParentNode.SelectNodes("//Item[@type='File' and @id and (@action = 'add' or @action = 'create' or @action = 'skip')]");
            List<string> fileIds = new List<string>(addedFileItems.Count);
            foreach (XmlElement fileElem in addedFileItems)
            {
                fileIds.Add(fileElem.GetAttribute("id"));
            }

            if (string.Equals(action, "VaultApplyItem", StringComparison.Ordinal))
            {
                _cco.ApplyItem.ApplyItemInternal(inDom, outDom);
            }
            else
            {
                _cco.Utilities.ApplyAML(inDom, outDom);
            }

            // On a fault the response is returned as it is, with no file names added.
            if (XML.HasAnyFault(outDom)) { return; }

            //we already know that the response exists because we checked this a few lines ago
            XmlElement strictResponseElem = XML.GetMessageNode(outDom);

            // File IDs are bound through ItemCriteria parameters rather than concatenated into the
            // SQL text.
            ItemCriteria fileCriteria = new ItemCriteria(_cco.ErrorLookup, "[ID]", fileIds.ToArray());
            InnovatorDBCommandParameterCollection commandParams = new InnovatorDBCommandParameterCollection(fileCriteria);
            string sql = "SELECT id, filename FROM " + _cco.DB.InnDatabase.GetTableName("File") + " WHERE " + fileCriteria.SqlClause;
            InnovatorDataSet dataSet = _cco.DB.InnDatabase.ExecuteSelectCommand(sql, commandParams);

            // Each returned row becomes a sibling Item under the message node, in the order the
            // database returns them.
            while (!dataSet.Eof)
            {
                string fileId = (string)dataSet["id"];
                string filename = (string)dataSet["filename"];

                XmlElement fileElem = XML.AppendNewNode(strictResponseElem, "Item");
                fileElem.SetAttribute("id", fileId);
                fileElem.SetAttribute("type", "File");
                XML.SetItemProperty(fileElem, "filename", filename);

                dataSet.MoveNext();
            }
        }

        /// <summary>
        /// Entry point for a vault's replication result. It logs the full request and answers with
        /// a NoValidSubscription fault when HasSubscription is 0; otherwise it prepares outDom and
        /// runs the update.
        /// </summary>
        internal static void Process(XmlDocument inDom, XmlDocument outDom)
        {
            Utils.LogDebugMessage(InnovatorServerContext.Current.CCO, "Vault finished replication txn : " + inDom.OuterXml);

            if (QueueProcessingThread.HasSubscription == 0)
            {
                Utils.LogDebugMessage(InnovatorServerContext.Current.CCO,
                                      "Vault replication is supported only with a valid subscription");
                XML.SetErrorMessage(outDom, ReplicationException.FaultCodeValue,
                                                       InnovatorServerContext.Current.CCO.ErrorLookup.Lookup("NoValidSubscription"));
                return;
            }

            XML.MakeBordersImplementation(outDom);

            VaultResponseProcessor processor = new VaultResponseProcessor(inDom);
            processor.DoProcess();
        }

        /// <summary>
        /// Binds to the current call context and copies the request's root element into a new Item
        /// so IOM getters can read it.
        /// </summary>
        internal VaultResponseProcessor(XmlDocument inDom)
        {
            _cco = InnovatorServerContext.Current.CCO;
            _innovator = new Innovator(new IOMConnection(_cco));

            _request = _innovator.newItem();
            _request.loadAML(inDom.DocumentElement.OuterXml);
        }

        /// <summary>
        /// The row lock is requested before the status is read, so the Pending check follows any
        /// other holder of that lock. The file is loaded before UpdateFileLocated because that step
        /// uses its id. _request, not _transaction, goes to UpdateTxn, so the status and any
        /// execution_attempt come from the vault's report.
        /// </summary>
        private void DoProcess()
        {
            lock (SyncObject)
            {
                WaitForTxnToBeAvailableForChange();
                CheckTxnStatus();

                _file = Utils.GetFile(_innovator, _transaction.getProperty("file_id"));

                string status = _request.getProperty("replication_status");
                // Located rows change only on success; other statuses go straight to UpdateTxn,
                // where Failed may become a retry.
                if ("Completed".Equals(status))
                {
                    UpdateFileLocated();
                }
                Utils.UpdateTxn(_cco, _request, status, _request.getProperty("error_msg", null));
            }
        }

        /// <summary>
        /// Loads the vault links, file id, status and the rule's replication_type in one query, and
        /// throws unless the status is exactly Pending.
        /// </summary>
        private void CheckTxnStatus()
        {
            Utils.LogDebugMessage(_cco, "Checking transaction status");
            string sTxnID = _request.getID();
            _transaction = _innovator.newItem("ReplicationTxn", "get");
            _transaction.setAttribute("select", "from_vault, to_vault, file_id, replication_status, replication_rule(replication_type)");
            _transaction.setID(sTxnID);
            _transaction = _transaction.apply();
            if (_transaction.isError())
            {
                throw new ReplicationException(_transaction.getErrorString());
            }
            string status = _transaction.getProperty("replication_status");
            if (!string.Equals(status, Utils.PendingStatus, StringComparison.Ordinal))
            {
                string errMsg = string.Format(System.Globalization.CultureInfo.InvariantCulture,
                        "Replication transaction with id='{0}' has status '{1}' instead of expected status '{2}'", sTxnID, status, Utils.PendingStatus);
                throw new ReplicationException(errMsg);
            }
        }

        /// <summary>
        /// Finds the Located rows of the source and target vaults, comparing IDs case-sensitively,
        /// and expects a source row because its file_version is copied. A missing target row is
        /// added. An existing one must get code 0 from Utils.LockItem, or the method throws.
        /// </summary>
        private void UpdateFileLocated()
        {
            Utils.LogDebugMessage(_cco, "Updating 'Located' of the file");

            Item fromVault = _transaction.getPropertyItem("from_vault");
            Item toVault = _transaction.getPropertyItem("to_vault");

            Item fromVaultLocated = null;
            Item toVaultLocated = null;
            Item allLocated = _innovator.newItem("Located", "get");
            allLocated.setAttribute("select", "file_version, related_id(id)");
            allLocated.setProperty("source_id", _file.getID());
            allLocated = allLocated.apply();
            for (int i = 0; (i <= (allLocated.getItemCount() - 1)); i++)
            {
                Item located = allLocated.getItemByIndex(i);
                string relatedId = located.getRelatedItemID();
                if (string.Equals(relatedId, fromVault.getID(), StringComparison.Ordinal))
                {
                    fromVaultLocated = located;
                }
                else if (string.Equals(relatedId, toVault.getID(), StringComparison.Ordinal))
                {
                    toVaultLocated = located;
                }
            }

            // update existing Located or add a new one
            string locatedAdd = null;
            if ((toVaultLocated == null))
            {
                Utils.LogDebugMessage(_cco, "Add 'Located' to the target vault");
                locatedAdd = string.Format(System.Globalization.CultureInfo.InvariantCulture,
                                           "<Item type='Located' action='add' doGetItem='0'>"
                                           + "<source_id>{0}</source_id><related_id>{1}</related_id>"
                                           + "</Item>", _file.getID(), toVault.getID());

            }
            else
            {
                Utils.LogDebugMessage(_cco, "Update 'Located' to the target vault");
                //locked by me - seems that our changes are not applied (lock only item that have been checked before)?
                int lockCode = Utils.LockItem(toVaultLocated, true);
                if ((lockCode != 0))
                {
                    string error = string.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                 "Failed to lock 'Located' with id='{0}'", toVaultLocated.getID());
                    throw new ReplicationException(error);
                }
            }

            bool changedPerm = false;
            var identity = (Identity)null;
            try
            {
                identity = Identity.GetById(SysIdentities.Administrators);
                changedPerm = Aras.Server.Security.Permissions.GrantIdentity(identity);

                if ((locatedAdd != null))
                {
                    Item added = _innovator.newItem();
                    added.loadAML(locatedAdd);
                    added = added.apply();
                    if (added.isError())
                    {
                        throw new ReplicationException(added);
                    }
                    toVaultLocated = added;
                }

                // The version is copied as text straight from the source row to the target row.
                string fileVersion = fromVaultLocated.getProperty("file_version");
                ChangeFileVersionOnLocated(toVaultLocated, fileVersion);
                // The unlock also runs for a newly added row; UnlockItem returns true at once if
                // it finds that row unlocked.
                if (!(Utils.UnlockItem(toVaultLocated)))
                {
                    string error = string.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                 "Failed to unlock 'Located' with id='{0}'", toVaultLocated.getID());
                    throw new ReplicationException(error);
                }

                // remove the source Located if its replication method is "Move"
                string replicationType = _transaction.getPropertyItem("replication_rule").getProperty("replication_type");
                // Only the exact value "Move" deletes the source Located, so the source vault no
                // longer lists the file.
                if ((string.Equals(replicationType, "Move", StringComparison.Ordinal)))
                {
                    Utils.LogDebugMessage(_cco, "Remove source 'Located'");
                    Item removedLocated = _innovator.newItem("Located", "delete");
                    removedLocated.setID(fromVaultLocated.getID());
                    removedLocated = removedLocated.apply();
                    if (removedLocated.isError())
                    {
                        throw new ReplicationException(removedLocated);
                    }
                }
            }
            finally
            {
                if (changedPerm)
                {
                    Aras.Server.Security.Permissions.RevokeIdentity(identity);
                }
            }
        }

        /// <summary>
        /// Writes only FILE_VERSION on the row with the given id, using bound parameters; lock
        /// fields are left untouched, which is why the caller unlocks afterwards.
        /// </summary>
        private void ChangeFileVersionOnLocated(Item located, string newFileVersion)
        {
            // Extremely difficult to modify a locked, previously existing `Located' using `Item.apply()' 
            // To resolve this issue, the `Located' will instead be updated using a SQL.
            // Long-term, it will be nicer to not have this code here, we could use the proper methods as long as 
            // the replication process locks the file before applying.

            Utils.LogDebugMessage(_cco, "Change 'file_version' on 'Located' with ID=" + located.getID());

            InnovatorDatabase db = _cco.DB.InnDatabase;
            string sql = " UPDATE " + db.GetTableName("Located") + " SET [FILE_VERSION] = @fv"
                + "  WHERE [ID] = @id";
            InnovatorDBCommandParameterCollection cmdParams = new InnovatorDBCommandParameterCollection();
            cmdParams.Add("@fv", InnovatorDataType.string_, newFileVersion);
            cmdParams.Add("@id", InnovatorDataType.item_, located.getID());
            db.ExecuteSQL(sql, cmdParams);
        }

        /// <summary>
        /// The UPDLOCK hint makes SQL Server take an update lock on the txn row; the returned rows
        /// are discarded, because the query exists only to take that lock.
        /// </summary>
        private void WaitForTxnToBeAvailableForChange()
        {
            // to get the updlock before
            InnovatorDatabase db = _cco.DB.InnDatabase;
            string sql = "SELECT [ID] FROM " + db.GetTableName("ReplicationTxn") + " WITH (UPDLOCK) WHERE [ID]=@id";
            InnovatorDBCommandParameterCollection cmdParams = new InnovatorDBCommandParameterCollection();
            cmdParams.Add("@id", InnovatorDataType.item_, _request.getID());
            db.ExecuteSelectCommand(sql, cmdParams);
        }
    }
}
