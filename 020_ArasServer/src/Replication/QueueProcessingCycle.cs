/*
 * Runs one pass over the replication queue and writes a summary Item into the response. The pass
 * takes due "NotStarted" ReplicationTxn items and checks each against the file's state and the
 * rule's optional custom method. Accepted items are marked Pending and posted to the target vault
 * server. The static Process entry point checks the subscription, then runs whole passes under a
 * process-wide lock. Each item is handled on a fresh connection in its own database transaction.
 * After a successful pass, under the vault response processor's lock, Pending items past their
 * rule's wait limit are marked Failed, and finished items are copied into ReplicationTxnLog and
 * deleted.
 */
using System;
using System.Globalization;
using System.Web;
using System.Xml;

using Aras.VisualBasic.CompilerServices;

using Aras.IOM;
using Aras.Server.Core;
using Aras.Server.Security;

namespace Aras.Server.Replication {
	/// <summary>
	/// Instances are created only by Process, one per pass, and hold the request's limits and the
	/// pass's submitted count.
	/// </summary>
	internal class QueueProcessingCycle {
		#region Constants
		/// <summary>
		/// Default batch size, used when max_batch is missing, unparsable or not positive.
		/// </summary>
		internal const int MaxBatchSize = 25;
		/// <summary>
		/// Default cap on Pending items; ProcessQueue subtracts the current Pending count from it
		/// to size the batch.
		/// </summary>
		private const int MaxPendingSize = 50;
		/// <summary>
		/// Default vault_timeout passed to SendRequestToVaultServer when the request gives none, or
		/// gives a non-positive or unparsable value.
		/// </summary>
		internal const int DefaultVaultTimeout = 5000;
		#endregion
		#region Fields
		/// <summary>
		/// Static, so passes started through Process run one at a time across all instances in the
		/// process.
		/// </summary>
		private static readonly object LockObj = new object();
		private readonly CallContext _cco;
		private readonly global::Aras.IOM.Innovator _innovator;
		/// <summary>
		/// File item of the transaction being handled; cleared before each item so an error message
		/// names a file only if one was fetched for that item.
		/// </summary>
		private Item _rfile;
		private readonly int _maxBatch;
		private readonly int _maxPending;
		private readonly int _vaultTimeout;
		/// <summary>
		/// Counts items submitted to a vault server and is reported as "processed"; the local
		/// procTxnCount in ProcessQueue also counts discarded items.
		/// </summary>
		private int _procTxnCount;
		#endregion
		#region Methods to process Innovator request
		/// <summary>
		/// Scheduled entry point: isManual is false, so only items whose not_before time has
		/// arrived are taken.
		/// </summary>
		internal static void Process(XmlDocument inDom, XmlDocument outDom) {
			Process(inDom, outDom, false);
		}
		internal static void Process(XmlDocument inDom, XmlDocument outDom, bool isManual) {
			if (inDom == null) {
				throw new ArgumentNullException("inDom");
			}
			if (outDom == null) {
				throw new ArgumentNullException("outDom");
			}
			// -1 means the licence was not checked yet; the check runs only in that state and
			// caches 1 or 0.
			if (QueueProcessingThread.HasSubscription == -1) {
				try {
					Utils.IsVaultReplicationLicenseValid();
					QueueProcessingThread.HasSubscription = 1;
				} catch (InnovatorServerException e) {
					QueueProcessingThread.HasSubscription = 0;
					throw new InnovatorServerException("Vault replication is supported only with a valid subscription", e);
				}
			}
			lock (LockObj) {
				// Element that BuildResponse appends the summary Item to.
				XmlElement outResultElement = XML.MakeBordersImplementation(outDom);
				var cycle = new QueueProcessingCycle(inDom);
				// ProcessQueue swaps CCO.DB.InnDatabase for per-item connections, so the original
				// is saved here and restored in the finally block.
				InnovatorDatabase ctxDB = InnovatorServerContext.Current.CCO.DB.InnDatabase;
                try
                {
                    cycle.ProcessQueue(isManual, outResultElement);
                }
                catch (Exception e)
                {
                    Utils.LogDebugMessage(InnovatorServerContext.Current.CCO, e.Message);
                    // The fault is written to outDom before rethrowing, and the cleanup below is
                    // then skipped.
                    XML.SetErrorMessage(outDom, ReplicationException.FaultCodeValue, e.Message);
                    throw;
                }
                finally
                {
                    InnovatorServerContext.Current.CCO.DB.InnDatabase = ctxDB;
                }
				// Cleanup runs only after a pass that did not throw, and holds
				// VaultResponseProcessor.SyncObject so it does not interleave with other code
				// using that lock.
				lock (VaultResponseProcessor.SyncObject) {
					try {
						cycle.DiscardHangingTxns();
						cycle.LogCompletedTxns();
					} catch (ReplicationException e) {
						Utils.LogDebugMessage(InnovatorServerContext.Current.CCO, e.Message);
						string message = string.Format(CultureInfo.InvariantCulture, "Replication queue processing finished with the following result:\\n{0}\\nbut subsequent processing of remaining replication transactions failed with the error: {1}", outResultElement.OuterXml, e.Message);
						XML.SetErrorMessage(outDom, ReplicationException.FaultCodeValue, message);
					}
				}
			}
		}
		#endregion
		#region Constructors
		/// <summary>
		/// Reads max_batch, max_pending and vault_timeout from the request item, and each falls
		/// back to its constant when bad. For example, max_batch="0" parses to 0 and is reset to
		/// 25, and max_pending="abc" fails to parse and becomes 50.
		/// </summary>
		private QueueProcessingCycle(XmlDocument inDom) {
			_cco = InnovatorServerContext.Current.CCO;
			_innovator = new global::Aras.IOM.Innovator(new Aras.Server.Core.IOMConnection(_cco));
			XmlElement requestItemElement = _cco.XML.GetNotNullRequestItem(inDom);
			string maxBatchStr = requestItemElement.GetAttribute("max_batch");
			string maxPendingStr = requestItemElement.GetAttribute("max_pending");
			string vaultTimeoutStr = (requestItemElement != null ? requestItemElement.GetAttribute("vault_timeout") : null);
			// TryParse sets the field to 0 on failure, so the fallback is applied explicitly.
			if (!int.TryParse(maxBatchStr, out _maxBatch)) {
				_maxBatch = QueueProcessingCycle.MaxBatchSize;
			}
			if (_maxBatch <= 0) {
				_maxBatch = QueueProcessingCycle.MaxBatchSize;
			}
			if (!int.TryParse(maxPendingStr, out _maxPending)) {
				_maxPending = MaxPendingSize;
			}
			if (_maxPending <= 0) {
				_maxPending = MaxPendingSize;
			}
			if (string.IsNullOrEmpty(vaultTimeoutStr)) {
				_vaultTimeout = DefaultVaultTimeout;
			} else {
				// int.Parse throws on bad format or overflow, and the catch turns either case into
				// the default.
				try {
					this._vaultTimeout = int.Parse(vaultTimeoutStr, NumberStyles.Integer, CultureInfo.InvariantCulture);
					if (this._vaultTimeout <= 0) {
						_vaultTimeout = DefaultVaultTimeout;
					}
				} catch {
					this._vaultTimeout = DefaultVaultTimeout;
				}
			}
		}
		#endregion
		#region Methods to process Innovator request
		/// <summary>
		/// Fetches due items, works out how many may be handled this pass, and processes them one
		/// by one. Each item runs in its own database transaction until the limit is reached. The
		/// queue is then queried again for the summary.
		/// </summary>
		private void ProcessQueue(bool isManual, XmlElement outResultElement) {
			Item txns = GetTransactionsForProcessing(isManual);
			// A null result means the query found no items, so the summary is built with zero
			// items to process.
			if (txns == null) {
				BuildResponse(null, 0, outResultElement);
				return;
            }
			int needsProc = txns.getItemCount();
			int pendingCount = 0;
			Item query = _innovator.newItem("ReplicationTxn", "get");
			query.setAttribute("select", "id");
			query.setProperty("replication_status", "Pending");
			Item cntItem = query.apply();
			// Error code "0" is the empty result, which leaves pendingCount at 0; any other error
			// aborts the pass.
			if (cntItem.isError()) {
				if (Operators.CompareString(cntItem.getErrorCode(), "0", false) != 0) {
					string message = string.Format(CultureInfo.InvariantCulture, "QueueProcessingCycle: Failed to execute the following AML: '{0}'", query.ToString());
					throw new ReplicationException(message);
				}
			} else {
				pendingCount = cntItem.getItemCount();
			}
			int failedCount = 0;
			Item rTxn = null;
			// The limit is the smallest of the free Pending room, the due items and the batch
			// size. For example, max_pending 50 with 45 Pending, 30 due and a batch of 25 gives
			// min(5, min(30, 25)) = 5.
			int maxProcTxns = Math.Min((_maxPending - pendingCount), Math.Min(needsProc, _maxBatch));
			Utils.LogDebugMessage(_cco, "Processing " + Conversions.ToString(maxProcTxns) + " transactions");
			global::Aras.Server.Core.InnovatorDatabase currCtxDB = null;
			int procTxnCount = 0;
			// Every due item may be visited, but only items for which ProcessTxn returns 1 count
			// toward the limit, so items left waiting do not use up the batch.
			for (int i = 0; (i <= (needsProc - 1)); i = (i + 1)) {
				try {
					_rfile = null;
					rTxn = txns.getItemByIndex(i);
					// Each item gets a newly opened connection, installed as the context database,
					// with its own transaction that is committed and closed on success.
					currCtxDB = _cco.DB.GetDatabaseOrThrowException(DatabaseGetType.OpenConnection);
					_cco.DB.InnDatabase = currCtxDB;
					currCtxDB.BeginTransaction();
					procTxnCount += ProcessTxn(rTxn);
					currCtxDB.CommitTransaction();
					currCtxDB.CloseConnection();
				} catch (Exception ex) {
					string rStatus = rTxn.getProperty("replication_status");
					currCtxDB.RollbackTransaction();
					currCtxDB.CloseConnection();
					string rStatusUpdateMsg = "Error ";
					if ((_rfile != null)) {
						rStatusUpdateMsg = (rStatusUpdateMsg + ("processing replication transaction for file with ID=" + _rfile.getID()));
					}
					rStatusUpdateMsg = (rStatusUpdateMsg + (": " + ex.Message));
					// Only an item whose in-memory status reads Pending is marked Failed, on a
					// separate connection, and only those raise failedCount; other items just get
					// the debug log.
					if ((Operators.CompareString(rStatus, "Pending", false) == 0)) {
						try {
							currCtxDB = _cco.DB.GetDatabaseOrThrowException(DatabaseGetType.OpenConnection);
							_cco.DB.InnDatabase = currCtxDB;
							Utils.UpdateTxn(_cco, rTxn, "Failed", rStatusUpdateMsg);
							failedCount = (failedCount + 1);
							currCtxDB.CommitTransaction();
						} catch (Exception) {
							currCtxDB.RollbackTransaction();
						} finally {
							currCtxDB.CloseConnection();
						}
					}
					Utils.LogDebugMessage(_cco, rStatusUpdateMsg);
				}
				// Stops once the counted items reach the limit; with a limit of 5 the loop breaks
				// after the fifth counted item.
				if ((procTxnCount > (maxProcTxns - 1))) {
					break;
				}
			}
			// Queried again so need_processing reports what is still NotStarted after this pass.
			txns = GetTransactionsForProcessing(isManual);
			BuildResponse(txns, failedCount, outResultElement);
		}
		/// <summary>
		/// Checks an item in order: the file exists, the source vault copy is current, the target
		/// copy is stale, no other Pending item targets the same file and vault, and the custom
		/// method approves. An item that passes every check is marked Pending and sent. Returns 1
		/// when the item is settled this pass, and 0 when it waits for a Pending item or the custom
		/// method rejects it.
		/// </summary>
		private int ProcessTxn(Item txn) {
			string logMsg = string.Format(CultureInfo.InvariantCulture, "Processing replication transaction with id='{0}'", txn.getID());
			Utils.LogDebugMessage(_cco, logMsg);
			try {
				// A lookup failure of this exception type is treated as a missing file, and the
				// item is discarded.
				_rfile = Utils.GetFile(_innovator, txn.getProperty("file_id"));
			} catch (InnovatorServerException) {
				Utils.UpdateTxn(_cco, txn, "Discarded", "The replicated file was not found");
				return 1;
			}
			string fID = _rfile.getID();
			// Location details are fetched once and reused for both staleness checks.
			Item fLDetails = Utils.GetAllLocated(_innovator, fID);
			string fromVault = txn.getPropertyItem("from_vault").getID(); ;
			if (Utils.IsFileStaleInVault(this._innovator, fID, fromVault, fLDetails)) {
				Utils.UpdateTxn(this._cco, txn, "Discarded", "The replicated file is stale in the source vault");
				return 1;
			}
			string toVault = txn.getPropertyItem("to_vault").getID();
			if (!Utils.IsFileStaleInVault(this._innovator, fID, toVault, fLDetails)) {
				Utils.UpdateTxn(this._cco, txn, "Discarded", "The replicated file is up-to-date in the target vault");
				return 1;
			}
			// Another Pending item for this file and target vault means a copy is already in
			// flight, so this one stays NotStarted for a later pass.
			if (HasPendingTxn(txn)) {
				return 0;
			}
			if (!CallCustomMethod(txn)) {
				return 0;
			}
			// The start time stored here, in UTC, is what DiscardHangingTxns measures the rule's
			// max_wait from.
			Utils.UpdateTxn(_cco, txn, "Pending", null, Utils.GetDateTimeStringForAml(_cco, DateTime.UtcNow, _innovator));
			_procTxnCount = (_procTxnCount + 1);
			SubmitTxnToVaultServer(txn);
			return 1;
		}
		/// <summary>
		/// Selects every Completed, Failed or Discarded item and archives each through LogTxn. An
		/// exception from LogTxn ends the loop, so the remaining items wait for a later pass.
		/// </summary>
		private void LogCompletedTxns() {
			Item txns = _innovator.applyAML("<AML><Item type='ReplicationTxn' action='get'>" + 
						"\t\t<or>" +
							"\t\t\t<replication_status>Completed</replication_status>" +
							"\t\t\t<replication_status>Failed</replication_status>" +
							"\t\t\t<replication_status>Discarded</replication_status>" +
						"\t\t</or>" +
					"\t</Item></AML>");
			// Error code "0" means no finished items were found and is not treated as a failure.
			if (txns.isError() && !string.Equals("0", txns.getErrorCode(), StringComparison.Ordinal)) {
				throw new ReplicationException(txns);
			}
			int rTxnCount = txns.getItemCount();
			for (int i = 0; (i <= (rTxnCount - 1)); i = (i + 1)) {
				Item rTxn = txns.getItemByIndex(i);
				LogTxn(rTxn);
			}
		}
		/// <summary>
		/// Copies the item's vaults, file, user, status, times, error text, rule and attempt into a
		/// new ReplicationTxnLog, then deletes the original. Both steps run with the Administrators
		/// identity granted. That grant is revoked in finally only when GrantIdentity reported that
		/// it added it.
		/// </summary>
		internal void LogTxn(Item txn) {
			string txnFromatStr = "<Item type='ReplicationTxnLog' action='add'>"
				+ "\t<from_vault>{0}</from_vault>"
				+ "\t<to_vault>{1}</to_vault>"
				+ "\t<file_id>{2}</file_id>"
				+ "\t<user_id>{3}</user_id>"
				+ "\t<replication_status>{4}</replication_status>"
				+ "\t<start_time>{5}</start_time>"
				+ "\t<end_time>{6}</end_time>"
				+ "\t<error_msg>{7}</error_msg>"
				+ "\t<replication_rule>{8}</replication_rule>"
				+ "<execution_attempt>{9}</execution_attempt></Item>";
			// Only error_msg is XML-escaped, because it holds free text such as exception
			// messages.
			string txnAml = string.Format(CultureInfo.InvariantCulture
				, txnFromatStr
				, txn.getPropertyItem("from_vault").getID()
				, txn.getPropertyItem("to_vault").getID()
				, txn.getProperty("file_id")
				, txn.getPropertyItem("user_id").getID()
				, txn.getProperty("replication_status")
				, txn.getProperty("start_time")
				, txn.getProperty("end_time")
				, global::System.Security.SecurityElement.Escape(txn.getProperty("error_msg", ""))
                , txn.getPropertyItem("replication_rule").getID()
                , txn.getProperty("execution_attempt")
			);
            const string deletTxnFormatStr = "<Item type='ReplicationTxn' id='{0}' action='delete'/>";
			bool revokeIdentity = false;
			Identity adminIdentity = null;
			try {
				adminIdentity = Identity.GetById(SysIdentities.Administrators);
				revokeIdentity = Aras.Server.Security.Permissions.GrantIdentity(adminIdentity);
				Item logTxn = _innovator.newItem();
				logTxn.loadAML(txnAml);
				Item res = logTxn.apply();
				if (res.isError()) {
					string message = string.Format(CultureInfo.InvariantCulture, "Failed to execute AML:\\n\\n'{0}'\\n\\nError: {1}", txnAml, res.getErrorString());
					throw new ReplicationException(message);
				}
				// The delete runs only after the log entry was added, so an item is not removed
				// without its log record.
				string delAml = string.Format(CultureInfo.InvariantCulture, deletTxnFormatStr, txn.getID());
				Item delTxn = _innovator.newItem();
				delTxn.loadAML(delAml);
				Item delTxnRes = delTxn.apply();
				if (delTxnRes.isError()) {
					string message = string.Format(CultureInfo.InvariantCulture, "Failed to delete replication txn with id='{0}'", txn.getID());
					throw new ReplicationException(message);
				}
			}finally {
				if (revokeIdentity) {
					Aras.Server.Security.Permissions.RevokeIdentity(adminIdentity);	
				}
			}
		}
		/// <summary>
		/// If the item's rule has a do_replicate method, it runs with a File item that carries only
		/// the file id. Only a result of exactly "1" approves the item. An error result, an
		/// exception or any other value discards it with a message naming the method. A rule
		/// without a method approves by default.
		/// </summary>
		private bool CallCustomMethod(Item txn) {
			Item rRule = txn.getPropertyItem("replication_rule");
			Item rMethod = rRule.getPropertyItem("do_replicate");
			if (rMethod != null) {
				Item file = _innovator.newItem("File");
				file.setID(txn.getProperty("file_id"));
				XmlDocument outDom = XML.CreateNewXMLDocument();
				// Starting with "<empty/>" keeps outDom loadable as AML even if the method writes
				// nothing into it.
				outDom.LoadXml("<empty/>");
				// Falls back to the method's id when keyed_name is absent, so the log messages
				// still identify the method.
				string rMethodName = rMethod.getAttribute("keyed_name", null);
				if (rMethodName == null) {
					rMethodName = "(ID=" + rMethod.getID() + ")";
				}
				string methodName = string.Format(CultureInfo.InvariantCulture, "Calling custom method '{0}'", rMethodName);
				Utils.LogDebugMessage(_cco, methodName);
				// Starts at "0", so an error result or an exception counts as a rejection.
				string resStr = "0";
				try {
					_cco.ApplyItem.ExecuteMethodById(rMethod.getID(), file.dom, outDom);
					Item res = _innovator.newItem();
					res.loadAML(outDom.OuterXml);
					if (res.isError()) {
						methodName = string.Format(CultureInfo.InvariantCulture, "Error executing the custom method '{0}': {1}", rMethodName, res.getErrorString());
					} else {
						resStr = res.getResult();
						methodName = string.Format(CultureInfo.InvariantCulture, "Finished custom method '{0}' with result: {1}", rMethodName, resStr);
					}
				} catch (Exception e) {
					methodName = string.Format(CultureInfo.InvariantCulture, "Exception executing the custom method '{0}': {1}", rMethodName, e.Message);
						
				}
				Utils.LogDebugMessage(_cco, methodName);
				if ((Operators.CompareString(resStr, "1", false) != 0)) {
					string logMsg = string.Format(CultureInfo.InvariantCulture, "Discarded based on the custom method '{0}' result: {1} (Original error: {2})", rMethodName, resStr, methodName);
					Utils.UpdateTxn(_cco, txn, "Discarded", logMsg);
					return false;
				}
			}
			return true;
		}
		/// <summary>
		/// Counts Pending items with the same file_id and to_vault, selecting only ids.
		/// </summary>
		private bool HasPendingTxn(Item txn) {
			Item query = _innovator.newItem("ReplicationTxn", "get");
			query.setAttribute("select", "id");
			query.setProperty("file_id", txn.getProperty("file_id"));
			query.setProperty("to_vault", txn.getProperty("to_vault"));
			query.setProperty("replication_status", "Pending");
			Item res = query.apply();
			return (res.getItemCount() > 0);
		}
		/// <summary>
		/// Builds a File item with action "replicate" carrying the file id, filename, source vault
		/// URL, txn id and replication type. It posts the item to the target vault's
		/// PostReplicationTxn with the caller's AUTHUSER and AUTHPASSWORD headers and the
		/// configured timeout. An error response throws, so ProcessQueue rolls back this item.
		/// </summary>
		private void SubmitTxnToVaultServer(Item txn) {
			// Both vault URLs are transformed against the current server variables before use.
			string targetVaultRootURL = _cco.Utilities.TransformUrl(txn.getPropertyItem("to_vault").getProperty("vault_url"), _cco.ContextII.ServerVariables, true);
			string sourceVaultRootURL = _cco.Utilities.TransformUrl(txn.getPropertyItem("from_vault").getProperty("vault_url"), _cco.ContextII.ServerVariables, true);
			XmlDocument newVaultSvrRequestDom = XML.CreateNewXMLDocument();
			_cco.XML.CreateNewItem(_cco.Cache, "File", newVaultSvrRequestDom);
			XmlElement newVaultSvrRequest = newVaultSvrRequestDom.DocumentElement;
			newVaultSvrRequest.SetAttribute("action", "replicate");
			newVaultSvrRequest.SetAttribute("id", txn.getProperty("file_id"));
			XML.SetItemProperty(newVaultSvrRequest, "filename", _rfile.getProperty("filename"));
			XML.SetItemProperty(newVaultSvrRequest, "from_vault", sourceVaultRootURL);
			XML.SetItemProperty(newVaultSvrRequest, "txn_id", txn.getID());
			XML.SetItemProperty(newVaultSvrRequest, "replication_type", txn.getPropertyItem("replication_rule").getProperty("replication_type"));
			XmlDocument newVaultSvrReponseDom = XML.CreateNewXMLDocument();
			HttpRequest request = _cco.Request;
            string authUser = request.Headers["AUTHUSER"];
            string authPassword = request.Headers["AUTHPASSWORD"];
			_cco.Utilities.SendRequestToVaultServer(targetVaultRootURL, newVaultSvrRequest.OuterXml, "PostReplicationTxn", newVaultSvrReponseDom, authUser, authPassword, false, _vaultTimeout);
			Item response = _innovator.newItem();
			response.loadAML(newVaultSvrReponseDom.OuterXml);
			if (response.isError()) {
				string responseMsg = string.Format(CultureInfo.InvariantCulture, "Replication request to the vault server '{0}' with id='{1}' failed: {2}", targetVaultRootURL, txn.getPropertyItem("to_vault").getID(), response.getErrorString());
				Utils.LogDebugMessage(_cco, responseMsg);
				throw new ReplicationException(responseMsg);		
			}
		}
		/// <summary>
		/// Marks Pending items Failed when their start_time plus the rule's max_wait has passed.
		/// max_wait is read as an HHMM string, and an empty value becomes "0100", which is 1 hour 0
		/// minutes.
		/// </summary>
		private void DiscardHangingTxns() {
			Item txns = _innovator.newItem();
			txns.loadAML("<Item type='ReplicationTxn' action='get' select='file_id, start_time, replication_rule, locked_by_id, replication_status' expand='1'>" +
				"<replication_status>Pending</replication_status>" +
			"</Item>");
			Item res = txns.apply();
			// Error code "0" means there are no Pending items, so nothing is done.
			if (res.isError() && (Operators.CompareString(res.getErrorCode(), "0", false) != 0)) {
				string message = string.Format(CultureInfo.InvariantCulture, "QueueProcessingCycle: Failed to execute the following AML: '{0}'", txns.ToString());
				throw new ReplicationException(message);
			}
			int txnCount = (res.getItemCount() - 1);
			for (int i = 0; (i <= txnCount); i = (i + 1)) {
				Item txn = res.getItemByIndex(i);
				string timeout = txn.getPropertyItem("replication_rule").getProperty("max_wait");
				if (string.IsNullOrEmpty(timeout)) {
					timeout = "0100";
				}
				if (IsTxnHanging(txn, timeout)) {
					// For example, max_wait "0130" gives the message "Exceeded allowed pending
					// timeout of '01h30min'".
					string info = string.Format(CultureInfo.InvariantCulture, "Exceeded allowed pending timeout of '{0}h{1}min'", timeout.Substring(0, 2), timeout.Substring(2, 2));
					Utils.UpdateTxn(_cco, txn, "Failed", info);
				}
			}
		}
		/// <summary>
		/// Reads start_time at fixed offsets of the yyyy-MM-ddTHH:mm:ss form as UTC, adds the
		/// timeout hours and minutes, and compares the sum with the current UTC time. A start at
		/// 10:15 with "0130" is hanging after 11:45. Any parse or range failure returns false, so a
		/// malformed value never marks an item Failed.
		/// </summary>
		private bool IsTxnHanging(Item txn, string timeout) {
			try {
				string timeOfStart = txn.getProperty("start_time");
				//we should convert start_time (in user TZ) to UTC in case of using TimeZone
				if (I18nSessionContext.GetCorporateTimeZone(_cco.Cache, null) != null) {
					timeOfStart = _innovator.getI18NSessionContext().ConvertNeutralToUtcDateTime(timeOfStart, "yyyy-MM-ddTHH:mm:ss");
				}
				int year = int.Parse(timeOfStart.Substring(0, 4), NumberStyles.Integer, CultureInfo.InvariantCulture);
				int month = int.Parse(timeOfStart.Substring(5, 2), NumberStyles.Integer, CultureInfo.InvariantCulture);
				int day = int.Parse(timeOfStart.Substring(8, 2), NumberStyles.Integer, CultureInfo.InvariantCulture);
				int hour = int.Parse(timeOfStart.Substring(11, 2), NumberStyles.Integer, CultureInfo.InvariantCulture);
				int minute = int.Parse(timeOfStart.Substring(14, 2), NumberStyles.Integer, CultureInfo.InvariantCulture);
				int second = int.Parse(timeOfStart.Substring(17, 2), NumberStyles.Integer, CultureInfo.InvariantCulture);
				DateTime txnEndTime = new DateTime(year, month, day, hour, minute, second, DateTimeKind.Utc);
				double timeoutHrs = double.Parse(timeout.Substring(0, 2), NumberStyles.Integer, CultureInfo.InvariantCulture);
				double timeoutMin = double.Parse(timeout.Substring(2, 2), NumberStyles.Integer, CultureInfo.InvariantCulture);
				txnEndTime = txnEndTime.AddHours(timeoutHrs);
				txnEndTime = txnEndTime.AddMinutes(timeoutMin);
				TimeSpan diff = DateTime.UtcNow.Subtract(txnEndTime);
				return (diff.TotalSeconds > 0);
			} catch {
				return false;
			}
		}
		#endregion
		#region Common methods
		/// <summary>
		/// Returns NotStarted items oldest first, expanded so related items such as the vaults and
		/// rule can be read through getPropertyItem. Manual runs take only items with no
		/// not_before; scheduled runs take items whose not_before is at or before the current UTC
		/// time. Returns null when the query finds nothing.
		/// </summary>
		private Item GetTransactionsForProcessing(bool isManual) {
			Item txns = _innovator.newItem();
			string selectAml = "<Item type='ReplicationTxn' orderBy='created_on' action='get' expand='1'/>";
			txns.loadAML(selectAml);
			txns.setProperty("replication_status", "NotStarted");
			if (isManual) {
				txns.setPropertyCondition("not_before", "is null");
			} else {
				txns.setProperty("not_before", Utils.GetDateTimeStringForAml(_cco, DateTime.UtcNow, _innovator));
				txns.setPropertyCondition("not_before", "le");
			}
			Utils.LogDebugMessage(_cco, "Query the replication queue for 'NotStarted' txns: " + txns.ToString());
			Item res = txns.apply();
			if (res.isError()) {
				if (Operators.CompareString(res.getErrorCode(), "0", false) != 0) {
					string message = string.Format(CultureInfo.InvariantCulture, "QueueProcessingCycle: Failed to execute the following AML: '{0}'", txns.ToString());
					throw new ReplicationException(message);
				} else return null;
			} else return res;
		}
		/// <summary>
		/// Counts File rows among the items' file ids that are locked by a user other than the
		/// current one. The ids go into a parameterised IN criterion, so a file listed by several
		/// items is counted once.
		/// </summary>
		private int HowManyLockedByOthers(Item waitingTxns) {
			if ((waitingTxns == null) || waitingTxns.isEmpty()) {
				return 0;
			}
			InnovatorDatabase _db = _cco.DB.InnDatabase;
			int wTxnCount = waitingTxns.getItemCount();
			string[] fIDs = new string[wTxnCount];
			for (int i = 0; (i <= (wTxnCount - 1)); i = (i + 1)) {
				fIDs[i] = waitingTxns.getItemByIndex(i).getProperty("file_id");
			}
			ItemCriteria isInCrit = new ItemCriteria(_cco.ErrorLookup, "id", fIDs);
			InnovatorDBCommandParameterCollection param = new InnovatorDBCommandParameterCollection(isInCrit);
			param.Add("@user_id", InnovatorDataType.item_, _cco.Variables.GetUserID());
			string query = " SELECT COUNT(*) " +
				" FROM " + _db.GetTableName("File") +
				" WHERE locked_by_id IS NOT NULL AND locked_by_id <> @user_id AND " + isInCrit.SqlClause;
			InnovatorDataSet reader = _db.ExecuteSelectCommand(query, param);
			return Conversions.ToInteger(reader[0]);
		}
		/// <summary>
		/// Appends one summary Item. need_processing is the number of items passed in, processed is
		/// _procTxnCount, failed comes from the caller, and locked_by_others comes from
		/// HowManyLockedByOthers.
		/// </summary>
		private void BuildResponse(Item txns, int failedTxns, XmlNode outResultElement) {
			int needsProc = ((txns == null) || txns.isEmpty()) ? 0 : txns.getItemCount();
			XmlElement result = outResultElement.OwnerDocument.CreateElement("Item");
			result.SetAttribute("type", "ReplicationTxn");
			result.SetAttribute("need_processing", needsProc.ToString(CultureInfo.InvariantCulture));
			result.SetAttribute("processed", _procTxnCount.ToString(CultureInfo.InvariantCulture));
			result.SetAttribute("locked_by_others", HowManyLockedByOthers(txns).ToString(CultureInfo.InvariantCulture));
			result.SetAttribute("failed", failedTxns.ToString(CultureInfo.InvariantCulture));
			outResultElement.AppendChild(result);
		}
		#endregion
	}
}
