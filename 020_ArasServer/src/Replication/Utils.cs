/*
 * Shared helpers for vault replication. They decide, from a file's Located rows, which vaults hold
 * its newest version; move a ReplicationTxn item to a new status; lock and unlock items under
 * elevated identities; and format times for AML. UpdateTxn is the central piece. It builds a bare
 * update item, locks it, turns a Failed status into a retry while the configured attempt limit
 * allows, stamps end_time for terminal statuses, and drops the elevated identity in a finally
 * block. The Located helpers accept a preloaded result so a caller can avoid querying the same
 * file twice.
 */
using Aras.IOM;
using Aras.Server.Core;
using Aras.Server.Security;
using System;
using System.Globalization;
using Aras.Server.Licensing;

namespace Aras.Server.Replication
{
    /// <summary>
    /// Holder for static members only; the private constructor keeps it from being instantiated.
    /// </summary>
    internal class Utils
    {
        private const string DebugModule = "Aras.Server.Replication";

        /// <summary>
        /// Values written to the txn's replication_status; UpdateTxn treats Completed, Failed and
        /// Discarded as terminal and stamps end_time only for those.
        /// </summary>
        internal const string NotStartedStatus = "NotStarted";
        internal const string PendingStatus = "Pending";
        internal const string DiscardedStatus = "Discarded";
        internal const string CompletedStatus = "Completed";
        internal const string FailedStatus = "Failed";

        /// <summary>
        /// Name of the cached variable that caps automatic retries; UpdateTxn clamps its value to
        /// the range 1..MaxExecutionAttempts.
        /// </summary>
        internal const string MaxAutomaticReplicationAttemptsVar = "MaxAutomaticReplicationAttempts";
        internal const string RemoveReplicationLogOnRerunVar = "RemoveReplicationLogOnRerun";

        /// <summary>
        /// Upper bound for the retry limit, applied even when the variable holds a larger number.
        /// </summary>
        private const int MaxExecutionAttempts = 5;

        private Utils()
        {
        }

        /// <summary>
        /// Returns false only when vaultId has a Located row whose file_version equals the highest
        /// version among all the file's Located rows; a vault with no row, or with an older
        /// version, counts as stale. Example: rows A=3 and B=5 give true for A and false for B.
        /// file_version is parsed with long.Parse, so a non-numeric value throws here. Pass null
        /// for allLocated to have the rows queried.
        /// </summary>
        internal static bool IsFileStaleInVault(Innovator innovator, string fileId, string vaultId, Item allLocated)
        {
            if ((allLocated == null))
            {
                allLocated = GetAllLocated(innovator, fileId);
            }

            long maxFileVersion = 0;
            Item targetVaultLocated = null;
            int itemCount = allLocated.getItemCount();
            for (int i = 0; (i <= (itemCount - 1)); i++)
            {
                Item located = allLocated.getItemByIndex(i);
                long fileVersion = long.Parse(located.getProperty("file_version"), NumberStyles.Integer, CultureInfo.InvariantCulture);
                if ((fileVersion > maxFileVersion))
                {
                    maxFileVersion = fileVersion;
                }

                // Vault IDs are compared ignoring case; if the vault appears more than once, the
                // last matching row is the one checked.
                if (string.Equals(vaultId, located.getRelatedItem().getID(), StringComparison.OrdinalIgnoreCase))
                {
                    targetVaultLocated = located;
                }
            }

            if (((targetVaultLocated != null)
                        && (maxFileVersion == long.Parse(targetVaultLocated.getProperty("file_version"), NumberStyles.Integer, CultureInfo.InvariantCulture))))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Picks the vault whose Located row has the highest file_version, keeping the first row on
        /// ties. A value that doesn't parse is treated as long.MaxValue, so such a row wins.
        /// Expects at least one row with a version above zero, because the result is read from the
        /// chosen row.
        /// </summary>
        internal static string GetFirstNotStaleVault(Innovator innovator, string fileId, Item allLocated)
        {
            if ((allLocated == null))
            {
                allLocated = GetAllLocated(innovator, fileId);
            }

            long maxFileVersion = 0;

            Item locatedWithMaxFileVersion = null;
            int itemCount = allLocated.getItemCount();
            for (int i = 0; (i <= (itemCount - 1)); i++)
            {
                Item located = allLocated.getItemByIndex(i);
                long fileVersion = 0;
                if (!long.TryParse(located.getProperty("file_version"), out fileVersion))
                {
                    fileVersion = long.MaxValue;
                }
                if ((fileVersion > maxFileVersion))
                {
                    maxFileVersion = fileVersion;
                    locatedWithMaxFileVersion = located;
                }
            }
            return locatedWithMaxFileVersion.getRelatedItemID();
        }

        /// <summary>
        /// Queries every Located relationship of the file with only file_version and related_id,
        /// and turns an error result into a ReplicationException, so callers get items to iterate.
        /// </summary>
        internal static Item GetAllLocated(Innovator innovator, string fileId)
        {
            Item located = innovator.newItem("Located", "get");
            located.setAttribute("select", "file_version, related_id");
            located.setProperty("source_id", fileId);
            located = located.apply();
            if (located.isError())
            {
                throw new ReplicationException(located);
            }
            return located;
        }

        /// <summary>
        /// Overload that writes no start_time.
        /// </summary>
        internal static void UpdateTxn(CallContext cco, Item aTxn, string status, string errMsg)
        {
            UpdateTxn(cco, aTxn, status, errMsg, null);
        }

        /// <summary>
        /// Writes status and error text to the ReplicationTxn described by aTxn, using a fresh
        /// update item that carries only type, id and the properties set here. Copies the resulting
        /// status back onto aTxn at the end. Runs under the Administrators identity and unlocks the
        /// txn again if this call locked it. A failure to lock, update or unlock throws
        /// ReplicationException.
        /// </summary>
        internal static void UpdateTxn(CallContext cco, Item aTxn, string status, string errMsg, string startTime)
        {
            Item txn = aTxn.newItem();

            //Specifies the item to be updated
            txn.loadAML((String.Format(CultureInfo.InvariantCulture, "<Item type='{0}' action='update' id='{1}'/>", aTxn.getType(), aTxn.getID())));

            //By default vault processing sums the current and original execution attempts, but we need only original execution attempt 
            //so we provide it as it was fetched when transaction was queued.
            string execAttemptStr = aTxn.getProperty("execution_attempt");
            if ((!(string.IsNullOrEmpty(execAttemptStr))))
            {
                txn.setProperty("execution_attempt", execAttemptStr);
            }

            if ((!String.IsNullOrEmpty(startTime)))
            {
                txn.setProperty("start_time", startTime);
            }

            bool changedPerm = false;
            bool fileIsLocked = false;
            var identity = (Identity)null;
            Item result = null;
            try
            {
                identity = Identity.GetById(SysIdentities.Administrators);
                changedPerm = Aras.Server.Security.Permissions.GrantIdentity(identity);


                //transaction shall be locked in order to update it
                bool selfLocked = false;
                bool needToLock = true;
                // A status of 2 makes the code unlock and then lock again; a status of 1 skips
                // locking, so fileIsLocked stays false and the final unlock is skipped too.
                int lockStatus = txn.getLockStatus();
                if ((lockStatus == 2))
                {
                    selfLocked = true;
                }
                else if ((lockStatus == 1))
                {
                    needToLock = false;
                }

                if (selfLocked)
                {
                    result = txn.unlockItem();
                    if (result.isError())
                    {
                        throw new ReplicationException(("Failed to unlock replication txn: " + result.getErrorString()));
                    }
                }

                if (needToLock)
                {
                    Item lockResult = txn.lockItem();
                    if (lockResult.isError())
                    {
                        throw new ReplicationException(("Failed to lock replication txn: " + lockResult.getErrorString()));
                    }
                    // fileIsLocked is true only when the lock attempt leaves status 1, and it is
                    // what makes the finally block unlock.
                    fileIsLocked = (txn.getLockStatus() == 1);}

                //emulate complicated scenarios with considering configurable execution attempts number
                if (string.Equals(status, FailedStatus))
                {
                    //get variables
                    int iExecPropVal = 0;
                    int iMaxAttemptsToRetryReplication = 0;

                    //parse it int cases if something invalid stored
                    if ((!Int32.TryParse(aTxn.getProperty("execution_attempt"), out iExecPropVal)))
                    {
                        // A missing or malformed attempt counter counts as the first attempt.
                        iExecPropVal = 1;
                    }

                    // Retry limit: a missing variable means "1", unparsable or non-positive values
                    // become 1, and values above 5 become 5. Example: limit 3 with
                    // execution_attempt "1" gives NotStarted and attempt 2, while attempt 3 keeps
                    // Failed. With the default limit of 1, a txn on attempt 1 stays Failed.
                    var variable = InnovatorServerContext.Current.CCO.Cache.GetVarInfoFromCache(Utils.MaxAutomaticReplicationAttemptsVar, null);
                    string sMaxAttemptsToRetryReplicationVal = (variable != null) ? variable.Value : "1";
                    if ((!Int32.TryParse(sMaxAttemptsToRetryReplicationVal, out iMaxAttemptsToRetryReplication)))
                    {
                        iMaxAttemptsToRetryReplication = 1;
                    }
                    else
                    {
                        if ((iMaxAttemptsToRetryReplication <= 0))
                        {
                            iMaxAttemptsToRetryReplication = 1;
                        }
                        else if ((iMaxAttemptsToRetryReplication > MaxExecutionAttempts))
                        {
                            iMaxAttemptsToRetryReplication = MaxExecutionAttempts;
                        }
                    }

                    // The rewrite happens before end_time is decided, so a txn sent back to
                    // NotStarted gets no end_time.
                    if ((iMaxAttemptsToRetryReplication > iExecPropVal))
                    {
                        //NOTE: ReRun functionality was implemented via Actions nested into Transaction Item, this nested Item 
                        //      'Execution Attempt' (1) counter should be reset manually before each next execution
                        status = NotStartedStatus;
                        txn.setProperty("execution_attempt", (iExecPropVal + 1).ToString(CultureInfo.InvariantCulture));
                    }
                }
                txn.setProperty("replication_status", status);
                if ((errMsg == null))
                {
                    // An absent message is stored as empty text, which clears any earlier error on
                    // the txn.
                    errMsg = string.Empty;
                }
                txn.setProperty("error_msg", errMsg);

                //provide only start_time and end_time, latest are updated automatically at server-side

                //NOTE: CompletedStatus | FailedStatus | DiscardedStatus
                if ((string.Equals(status, CompletedStatus) || string.Equals(status, FailedStatus)
                            || string.Equals(status, DiscardedStatus)))
                {
                    txn.setProperty("end_time", GetDateTimeStringForAml(cco, DateTime.UtcNow, txn.getInnovator()));
                }

                //NOTE: prevent from returning full item content as IOM does for durable items
                txn.setAttribute("doGetItem", "0");

                // Because the item was built bare, apply updates only the properties set above.
                Item ret = txn.apply();
                if (ret.isError())
                {
                    string errorMessage = string.Format(CultureInfo.InvariantCulture,
                                                        "Failed to update the replication transaction: '{0}'. Original error: {1}",
                                                                      txn.ToString(), ret.getErrorString());
                    throw new ReplicationException(errorMessage);
                }

                //update current transaction for future handling 
                aTxn.setProperty("replication_status", status);
            }
            finally
            {
                // Permission is revoked only if GrantIdentity reported a change, so an identity
                // the caller already held stays in place.
                if (changedPerm)
                {
                    Aras.Server.Security.Permissions.RevokeIdentity(identity);
                }
                if (fileIsLocked)
                {
                    result = txn.unlockItem();
                }
            }
            // An unlock failure is reported only after permissions are restored, and only when no
            // earlier exception is already propagating; result may also still hold the successful
            // unlock from before the update.
            if (result != null && result.isError())
            {
                throw new ReplicationException("Failed to unlock replication txn after update: " + result.getErrorString());
            }
        }

        /// <summary>
        /// Returns 0 when the item ends with status 1, either because it is locked here or because
        /// it already was and acceptLockedByMe is true. Returns 1 when it is already locked (status
        /// 2, or status 1 without acceptLockedByMe). Returns 2 when the lock attempt doesn't leave
        /// status 1. The status is fetched under File Administrators and the lock is taken under
        /// Administrators. The lockItem result is ignored; only getLockStatus decides.
        /// </summary>
        internal static int LockItem(Item item, bool acceptLockedByMe)
        {
            Identity identity = Identity.GetByName("File Administrators");
            bool changedPerm = Aras.Server.Security.Permissions.GrantIdentity(identity);
            int lockStatus = 0;
            try
            {
                //by default the file is locked by file admimnistrators
                //however to avoid possible issues with wrong permissions we specify them manually
                lockStatus = item.fetchLockStatus();
            }
            finally
            {
                if (changedPerm)
                {
                    Aras.Server.Security.Permissions.RevokeIdentity(identity);
                }
            }
            if ((lockStatus == 1))
            {
                if (acceptLockedByMe)
                {
                    return 0;
                }
                return 1;
            }
            else if ((lockStatus == 2))
            {
                return 1;
            }
            changedPerm = false;
            identity = Identity.GetById(SysIdentities.Administrators);
            try
            {
                changedPerm = Aras.Server.Security.Permissions.GrantIdentity(identity);
                item.lockItem();
            }
            finally
            {
                if (changedPerm)
                {
                    Aras.Server.Security.Permissions.RevokeIdentity(identity);
                }
            }
            if ((item.getLockStatus() != 1))
            {
                return 2;
            }
            return 0;
        }

        internal static bool UnlockItem(Item item)
        {
            return UnlockItem(item, -1);
        }

        /// <summary>
        /// Pass -1 to fetch the lock status from the server, or pass a known status to skip that
        /// query. Status 0 returns true at once. Otherwise the item is unlocked under the
        /// Administrators identity, looked up by name, and the method returns true only if that
        /// call succeeds and getLockStatus then reports 0.
        /// </summary>
        internal static bool UnlockItem(Item item, int lockStatus)
        {
            if ((lockStatus == -1))
            {
                lockStatus = item.fetchLockStatus();
            }
            //not locked
            if ((lockStatus == 0))
            {
                return true;
            }
            Identity idm = Identity.GetByName("Administrators");
            bool changedPerm = false;
            try
            {
                changedPerm = Aras.Server.Security.Permissions.GrantIdentity(idm);
                Item ret = item.unlockItem();
                if (ret.isError())
                {
                    return false;
                }
            }
            finally
            {
                if (changedPerm)
                {
                    Aras.Server.Security.Permissions.RevokeIdentity(idm);
                }
            }
            if ((item.getLockStatus() != 0))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Formats the UTC time to whole seconds with no zone suffix; for example, hour 9 minute 5
        /// second 0 gives "09:05:00" in the time part. If the session has a time zone, the text is
        /// converted to neutral form through the I18N session context; otherwise the UTC text is
        /// returned as it is.
        /// </summary>
        internal static string GetDateTimeStringForAml(CallContext cco, DateTime dtutc, Innovator inn)
        {
            string strDateTimeUtc = String.Format(CultureInfo.InvariantCulture, "{0:D4}-{1:D2}-{2:D2}T{3:D2}:{4:D2}:{5:D2}",
                dtutc.Year, dtutc.Month, dtutc.Day, dtutc.Hour, dtutc.Minute, dtutc.Second);

            if (I18nSessionContext.Current.GetTimeZone(cco.Cache) != null)
            {
                strDateTimeUtc = inn.getI18NSessionContext().ConvertUtcDateTimeToNeutral(strDateTimeUtc, "yyyy-MM-ddTHH:mm:ss");
            }
            return strDateTimeUtc;
        }

        /// <summary>
        /// Sends the message both to the debug log and to the call-context trace under the same
        /// module name.
        /// </summary>
        internal static void LogDebugMessage(CallContext cco, string msg)
        {
            cco.Logger.debuglog(DebugModule, msg);
            cco.ContextII.WriteTrace(DebugModule, msg);
        }

        /// <summary>
        /// Fetches the File by id with only filename and locked_by_id; an error result becomes a
        /// ReplicationException.
        /// </summary>
        internal static Item GetFile(Innovator innovator, string id)
        {
            Item ret = innovator.newItem("File", "get");
            ret.setID(id);
            ret.setAttribute("select", "filename, locked_by_id");
            ret = ret.apply();
            if (ret.isError())
            {
                throw new ReplicationException(ret);
            }
            return ret;
        }

        /// <summary>
        /// Returns true whenever ConsumeLicense returns normally; the method has no path that
        /// returns false.
        /// </summary>
        internal static bool IsVaultReplicationLicenseValid()
        {
            LicenseManager licenseManager = new LicenseManager(InnovatorServerContext.Current.CCO);
            licenseManager.ConsumeLicense("Aras.VaultReplication");
            return true;
        }
    }
}
