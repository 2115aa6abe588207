/*
 * Creates, starts and updates file exchange transactions (FileExchangeTxn items) and the per-file
 * FileExchangeTxnState rows under them. The work runs through an Innovator instance bound to the
 * call context captured when the object is built. CreateFileExchangeTxn and StartFileExchangeTxn
 * read AML items from a SOAP request and pick an IFileExchangeService from the transaction's
 * service_provider value. Before handing a transaction to its service, StartFileExchangeTxn marks
 * it InProgress through UpdateFileExchangeTxn. Status writes run with the super user identity
 * granted for the duration of the call, and can run in a separate connection and transaction that
 * temporarily replaces callContext.DB.InnDatabase and is restored afterwards.
 */
#region

using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security;
using System.Xml;
using Aras.FileExchange;
using Aras.IOM;
using Aras.Server.Core;
using Aras.Server.Security;
using Aras.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using PropertyInfo = Aras.Server.Core.PropertyInfo;

#endregion

namespace Aras.Server.FileExchange
{
	internal class Utils
	{
		/// <summary>
		/// Request context captured at construction; its DB, Cache, Logger and Variables are used
		/// throughout.
		/// </summary>
		protected CallContext callContext;
		/// <summary>
		/// Built over the same call context, so every apply() in this class goes through that
		/// context's current database.
		/// </summary>
		protected Innovator innovatorInstance;

		internal Utils()
		{
			// Reads the ambient server context, so an instance belongs to the request that created
			// it.
			this.callContext = InnovatorServerContext.Current.CCO;
			this.innovatorInstance = new Innovator(new IOMConnection(this.callContext));
		}

		internal CallContext Cco
		{
			get
			{
				return this.callContext;
			}
		}

		internal Innovator Innovator
		{
			get
			{
				return this.innovatorInstance;
			}
		}

		internal void UpdateFileExchangeStatus(Item fileExchangeTxn, Dictionary<string, string> dictFiles, ExchangeStatus status, bool isId,
			Dictionary<string, string> idError)
		{
			// Needs no open transaction from the caller: it opens, commits and closes its own
			// connection.
			this.LogDebugMessage(
				string.Format(CultureInfo.InvariantCulture,
					"FileExchangeTxn (ID='{0}') - updating status of 'FileExchangeTxnState' relationships to '{1}'",
					fileExchangeTxn.getID(), status.ToString()));
			// Found before the new connection is swapped in, so the lookup uses the caller's
			// database.
			Item rels = this.GetFileExchangeTxnStateItems(fileExchangeTxn, dictFiles, isId);
			// Kept so the finally block can put the caller's database back after the temporary one
			// is closed.
			InnovatorDatabase saveDb = this.callContext.DB.InnDatabase;
			InnovatorDatabase db = null;
			bool IdentityIsGranted = false;
			Identity superIdentity = null;
			try
			{
				superIdentity = Identity.GetById(SysIdentities.Super_User);
				// The result records whether this call added the identity; revocation below
				// depends on it.
				IdentityIsGranted = Aras.Server.Security.Permissions.GrantIdentity(superIdentity);

				db = this.callContext.DB.GetDatabaseOrThrowException(DatabaseGetType.OpenConnection);
				// Swapped in so the Innovator applies made by EditFileExchangeTxnStateItems run
				// inside this transaction.
				this.callContext.DB.InnDatabase = db;
				db.BeginTransaction();
				this.EditFileExchangeTxnStateItems(rels, dictFiles, status, isId, idError);
				db.CommitTransaction();
			}
			catch (Exception)
			{
				db.RollbackTransaction();
				// Rethrown after the rollback, so none of the state edits stay and the caller
				// still sees the failure.
				throw;
			}
			finally
			{
				this.callContext.DB.InnDatabase = saveDb;
				db.CloseConnection();
				// Revoked only when this call's grant returned true.
				if (IdentityIsGranted)
				{
					Aras.Server.Security.Permissions.RevokeIdentity(superIdentity);
				}
			}
		}

		/// <summary>
		/// The status is written only when fileExchangePackage is null. Otherwise only the package
		/// link is set, though ErrorOccurred still cascades to the file states. With
		/// isNewTransaction false, the edit joins whatever database and transaction the caller has
		/// current.
		/// </summary>
		internal void UpdateFileExchangeTxn(Item fileExchangeTxn, Item fileExchangePackage, ExchangeStatus status, bool isNewTransaction,
			string message, int transferAttempts = -1)
		{
			string logMessage = string.Format(CultureInfo.InvariantCulture,
				"FileExchangeTxn (ID='{0}') - updating ", fileExchangeTxn.getID());
			// The same id is used for the edit and for the FileExchangeTxn_ log file name.
			string txnId = fileExchangeTxn.getID();
			Item txnItem = this.innovatorInstance.newItem("FileExchangeTxn", "edit");
			txnItem.setID(txnId);

			if (fileExchangePackage == null)
			{
				txnItem.setProperty("txn_status", status.ToString());
				logMessage = logMessage + "'txn_status' to " + status.ToString();

				if (!string.IsNullOrEmpty(message))
				{
					string itemTypeId = this.Cco.Cache.GetItemTypeFromCache(CriteriaType.Name, "FileExchangeTxn").Id;
					PropertyInfo errorPropInfo = this.Cco.Cache.GetPropertyInfoFromCache(itemTypeId, "error");
					int maxErrorLength = Conversions.ToInteger(errorPropInfo.Stored_length);

					// Long messages are cut to the column's stored length, and the full text goes
					// to a debug file. Example: a stored length of 512 and a 32-character id give
					// a 22 + 48 + 10 = 80-character suffix, so the first 432 characters are kept
					// and the result is exactly 512.
					if (message.Length > maxErrorLength)
					{
						string errorLogFile = "FileExchangeTxn_" + txnId;
						this.Cco.Utilities.WriteDebug(errorLogFile, message);
						string errorMessageAddition = ". See more details in " + errorLogFile + " log file.";
						message = message.Substring(0, maxErrorLength - errorMessageAddition.Length) + errorMessageAddition;
					}

					txnItem.setProperty("error", message);
					logMessage = logMessage + " and 'error' to '" + message + "'";
				}
			}
			else
			{
				string packageId = fileExchangePackage.getID();
				txnItem.setProperty("package", packageId);
				logMessage = logMessage + "'package' to " + packageId;
			}

			// -1 means leave the counter untouched. Any other value is stored plus one, so 2
			// becomes 3.
			if (transferAttempts != -1)
			{
				transferAttempts = transferAttempts + 1;
				txnItem.setProperty("transfer_attempts", string.Format(CultureInfo.InvariantCulture, "{0}", transferAttempts));
			}

			// Status comparison is case-insensitive. Each matching state row is attached to
			// txnItem as an edit relationship, so one apply() updates the transaction and its
			// files together.
			if (status == ExchangeStatus.ErrorOccurred)
			{
				//mark all rel items "In_Progress" como "Error_Occured"
				Item relationsList = this.innovatorInstance.newItem("FileExchangeTxnState", "get");
				relationsList.setProperty("source_id", fileExchangeTxn.getID());
				relationsList.setAttribute("select", "file_id, file_name, status");
				relationsList = relationsList.apply();
				// Rows in any status other than InProgress are left as they are.
				for (int i = 0; i <= relationsList.getItemCount() - 1; i++)
				{
					Item fileExchangeTxnState = relationsList.getItemByIndex(i);
					if (string.Compare(fileExchangeTxnState.getProperty("status"), ExchangeStatus.InProgress.ToString(),
							StringComparison.OrdinalIgnoreCase) == 0)
					{
						fileExchangeTxnState.setProperty("status", ExchangeStatus.ErrorOccurred.ToString());
						fileExchangeTxnState.setAction("edit");
						txnItem.addRelationship(fileExchangeTxnState);
					}
				}
			}

			//use 'edit' instead of 'merge' due to FileExchangeTxn doesn't have related_id property,
			//so merge returns and error ('There is no matching item for related_id.')
			this.LogDebugMessage(logMessage);
			InnovatorDatabase saveDb = this.callContext.DB.InnDatabase;
			InnovatorDatabase db = null;
			bool IdentityIsGranted = false;
			Identity superIdentity = null;
			try
			{
				superIdentity = Identity.GetById(SysIdentities.Super_User);
				IdentityIsGranted = Aras.Server.Security.Permissions.GrantIdentity(superIdentity);

				// Only this branch opens a connection, so db stays null when the caller's
				// transaction is used.
				if (isNewTransaction)
				{
					db = this.callContext.DB.GetDatabaseOrThrowException(DatabaseGetType.OpenConnection);
					this.callContext.DB.InnDatabase = db;
					db.BeginTransaction();
				}
				Item result = txnItem.apply();
				// An error result is turned into an exception so the catch rolls back the new
				// transaction.
				if (result.isError())
				{
					throw new InnovatorServerException(result.getErrorString());
				}
				if (isNewTransaction)
				{
					db.CommitTransaction();
				}
			}
			catch (Exception)
			{
				if (isNewTransaction)
				{
					db.RollbackTransaction();
				}
				throw;
			}
			finally
			{
				// The database is restored and closed only when this method opened it.
				if (isNewTransaction)
				{
					this.callContext.DB.InnDatabase = saveDb;
					db.CloseConnection();
				}
				if (IdentityIsGranted)
				{
					Aras.Server.Security.Permissions.RevokeIdentity(superIdentity);
				}
			}
		}

		internal void LogDebugMessage(string message)
		{
			// Default category used by every log call in this class.
			this.LogDebugMessage("Aras.Server.FileExchange", message);
		}

		internal void LogDebugMessage(string category, string message)
		{
			// Each message goes both to the server debug log and to the request trace.
			this.callContext.Logger.debuglog(category, message);
			this.callContext.Context.Trace.Write(category, message);
		}

		/// <summary>
		/// Returns the current user's default_vault item, expanded and holding only
		/// vault_url_pattern, rather than the URL string itself.
		/// </summary>
		internal Item GetUserDefaultVaultUrl()
		{
			Item user = this.Innovator.newItem("User", "get");
			user.setID(this.Cco.Variables.GetUserID());
			user.setAttribute("expand", "1");
			user.setAttribute("select", "default_vault(vault_url_pattern)");

			user = user.apply();

			return user.getPropertyItem("default_vault");
		}

		internal Item GetTxnWithRequiredInfo(string fileExchangeTxnId)
		{
			Item fileExchangeTxn = this.innovatorInstance.newItem("FileExchangeTxn", "get");
			fileExchangeTxn.setID(fileExchangeTxnId);
			// Loads the transaction plus one level of FileExchangeTxnState relationships. The
			// select list is split by '|' in the same order as the config_path entries:
			// transaction properties first, then file state properties.
			fileExchangeTxn.setAttribute("config_path", ".|FileExchangeTxnState");
			fileExchangeTxn.setAttribute("levels", "1");
			fileExchangeTxn.setAttribute("select",
				"txn_number, txn_status, txn_type, data, transfer_attempts,|file_name, file_id, status");

			return fileExchangeTxn.apply();
		}

		internal void CreateFileExchangeTxn(XmlDocument inDom, XmlDocument outDom)
		{
			// Accepts Envelope and Body either in the SOAP envelope namespace or with no
			// namespace, under the element named by the SOAP action.
			XmlNodeList itemsList =
				inDom.SelectNodes(
					"/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/" +
					SOAPAction.CreateFileExchangeTxn + "/AML/Item[@type='FileExchangeTxn']");
			if (itemsList.Count == 0)
			{
				throw new TagItemIsNotFoundInRequestException("AML does not have any item with type 'FileExchangeTxn'");
			}

			List<string> idList = new List<string>();

			foreach (XmlNode txnItem in itemsList)
			{
				// Each item is validated and created in turn. An exception stops the loop, and
				// transactions already applied for earlier items are not removed here.
				string txnType = XML.GetNodeElement(txnItem, "txn_type");
				string packageId = string.Empty;
				if (string.IsNullOrEmpty(txnType))
				{
					throw new ArgumentException("Type of transaction can't be null or empty");
				}
				// The type is matched after lower-casing, so "Upload" and "UPLOAD" pass, and it is
				// then normalised to the enum name.
				if (Operators.CompareString(Strings.LCase(txnType), "upload", false) == 0)
				{
					txnType = FileExchangeTxnType.Upload.ToString();
					packageId = XML.GetNodeElement(txnItem, "package");
					if (string.IsNullOrEmpty(packageId))
					{
						throw new ArgumentException("package id can't be null or empty, if type of transaction is 'upload'");
					}
				}
				else if (Operators.CompareString(Strings.LCase(txnType), "download", false) == 0)
				{
					txnType = FileExchangeTxnType.Download.ToString();
				}
				else
				{
					throw new ArgumentException("type of transaction can be 'upload' or 'download'");
				} ;
				// This value selects the service implementation through the factory, and it also
				// feeds the upload or download setup.
				string rootFolder = XML.GetNodeElement(txnItem, "service_provider");
				if (string.IsNullOrEmpty(rootFolder))
				{
					throw new ArgumentException("File exchange service can't be null or empty");
				}
				XmlNode data = txnItem.SelectSingleNode("data");
				XmlDocument xmlData = XML.CreateNewXMLDocument();
				if (data == null)
				{
					throw new ArgumentException("Passed data can't be null");
				}
				// The whole data element, including its own tag, becomes the service's setup
				// document.
				xmlData.LoadXml(data.OuterXml);

				IFileExchangeService service = FileExchangeServiceFactory.CreateExchangeService(rootFolder);

				Item fileExchangeTxn = null;
				// Compares against the normalised enum name set above, not the raw request text.
				if (string.Equals(txnType, FileExchangeTxnType.Upload.ToString()))
				{
					Item packageFiles = this.innovatorInstance.newItem("FileExchangePackageFile", "get");
					packageFiles.setAttribute("select", "related_id");
					// Despite the variable name, this fetches the package with its package file
					// relationships (related_id only), and the service then turns it into the
					// transaction to create.
					fileExchangeTxn = this.innovatorInstance.newItem("FileExchangePackage", "get");
					fileExchangeTxn.setID(packageId);
					fileExchangeTxn.addRelationship(packageFiles);
					fileExchangeTxn = fileExchangeTxn.apply();
					if (fileExchangeTxn.isError())
					{
						throw new ArgumentException(fileExchangeTxn.getErrorString());
					}
					fileExchangeTxn = service.SetupFileExchangeUpload(fileExchangeTxn, xmlData);
				}
				else
				{
					fileExchangeTxn = service.SetupFileExchangeDownload(xmlData);
				}
				bool IdentityIsGranted = false;
				Identity superIdentity = Identity.GetById(SysIdentities.Super_User);
				try
				{					
					IdentityIsGranted = Aras.Server.Security.Permissions.GrantIdentity(superIdentity);
					// Only the create apply runs with the super user identity. The package read
					// above uses the caller's permissions.
					fileExchangeTxn = fileExchangeTxn.apply();
				}
				finally
				{
					if (IdentityIsGranted)
					{
						Aras.Server.Security.Permissions.RevokeIdentity(superIdentity);
					}
				}
				if (fileExchangeTxn.isError())
				{
					throw new InnovatorServerException(fileExchangeTxn.dom);
				}
				idList.Add(fileExchangeTxn.getID());
			}

			// The response holds one bare Item element per created transaction, carrying only its
			// type and id, in request order.
			XmlNode outBody = XmlProxy.MakeBorders(outDom);
			foreach (string id in idList)
			{
				XmlElement txnItem = (XmlElement) outBody.AppendChild(outDom.CreateElement("Item"));
				txnItem.SetAttribute("type", "FileExchangeTxn");
				txnItem.SetAttribute("id", id);
			}
		}

		internal void StartFileExchangeTxn(XmlDocument inDom, XmlDocument outDom)
		{
			XmlNodeList itemsList =
				inDom.SelectNodes(
					"/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/" +
					SOAPAction.StartFileExchangeTxn + "/AML/Item[@type='FileExchangeTxn']");
			if (itemsList.Count == 0)
			{
				throw new TagItemIsNotFoundInRequestException("AML does not have any item with type 'FileExchangeTxn'");
			}

			foreach (XmlElement txnItem in itemsList)
			{
				// Each item must carry a non-empty id.
				string fileExTxnId = this.Cco.XML.GetNotEmptyId(txnItem);

				Item fileExchangeTxn = this.innovatorInstance.newItem("FileExchangeTxn", "get");
				fileExchangeTxn.setID(fileExTxnId);
				fileExchangeTxn.setAttribute("select", "service_provider");
				// The first read fetches only service_provider, to choose the service. The full
				// read follows once the service exists.
				fileExchangeTxn = fileExchangeTxn.apply();
				if (fileExchangeTxn.isError())
				{
					throw new InnovatorServerException(fileExchangeTxn.dom);
				}
				IFileExchangeService service =
					FileExchangeServiceFactory.CreateExchangeService(fileExchangeTxn.getProperty("service_provider"));

				fileExchangeTxn = this.GetTxnWithRequiredInfo(fileExchangeTxn.getID());
				string txnStatus = fileExchangeTxn.getProperty("txn_status");
				// Exact, case-sensitive comparison. Only ErrorOccurred or NotStarted transactions
				// can be started, which allows a retry after a failure.
				if (Operators.CompareString(txnStatus, ExchangeStatus.ErrorOccurred.ToString(), false) != 0 &&
				    Operators.CompareString(txnStatus, ExchangeStatus.NotStarted.ToString(), false) != 0)
				{
					string message = "The FileExchangeTxn '" + fileExchangeTxn.getProperty("txn_number") + "' (ID='" +
					                 fileExchangeTxn.getID() +
					                 "') could not be started transfer as it does not have status 'ErrorOccurred' or 'NotStarted'";
					throw new InnovatorServerException(message);
				}

				// The InProgress status and the incremented transfer_attempts are committed in
				// their own transaction before the service starts the transfer.
				this.UpdateFileExchangeTxn(fileExchangeTxn, null, ExchangeStatus.InProgress, true, null,
					Conversions.ToInteger(fileExchangeTxn.getProperty("transfer_attempts")));
				service.StartFileExchangeTxn(fileExchangeTxn);
			}

			// The output gets an empty body, with no per-item results.
			XmlProxy.MakeBorders(outDom);
		}

		/// <summary>
		/// Builds a get query for the transaction's state rows. With dictFiles, it filters on
		/// file_id or file_name by its keys. With null dictFiles, it filters on the ids of the
		/// relationships already loaded on fileExchangeTxn.
		/// </summary>
		private Item GetFileExchangeTxnStateItems(Item fileExchangeTxn, Dictionary<string, string> dictFiles, bool isId)
		{
			string rels =
				"<Item type='FileExchangeTxnState' action='get' select='file_id, file_name, status'><source_id>" +
				fileExchangeTxn.getID() + "</source_id>";
			if (dictFiles != null)
			{
				// The or wrapper is added only for two or more criteria. With one key the single
				// condition stands alone. With an empty dictionary only source_id remains, so
				// every state of the transaction is returned.
				if (dictFiles.Count > 1)
				{
					rels = rels + "<or>";
				}
				string propName = (isId ? "file_id" : "file_name");
				foreach (string fileNameOrId in dictFiles.Keys)
				{
					// A ']]>' inside a value is split across two CDATA sections, so "a]]>b"
					// becomes "a]]]]><![CDATA[>b" and still reads back as "a]]>b".
					rels = rels +
					       string.Format(CultureInfo.InvariantCulture, "<{0}><![CDATA[{1}]]></{0}>", propName,
						       fileNameOrId.Replace("]]>", "]]]]><![CDATA[>"));
				}
				if (dictFiles.Count > 1)
				{
					rels = rels + "</or>";
				}
			}
			else
			{
				Item relationships = fileExchangeTxn.getRelationships();
				int count = relationships.getItemCount();
				if (count > 1)
				{
					rels = rels + "<or>";
				}
				// With no loaded relationships no id criteria are added, so the query again
				// returns every state row of the transaction.
				for (int i = 0; i <= count - 1; i++)
				{
					rels = rels + "<id>" + relationships.getItemByIndex(i).getID() + "</id>";
				}
				if (count > 1)
				{
					rels = rels + "</or>";
				}
			}
			rels = rels + "</Item>";
			Item relInfo = this.innovatorInstance.newItem();
			relInfo.loadAML(rels);
			return relInfo.apply();
		}

		/// <summary>
		/// Writes one batched AML edit per row in rels. Each edit sets the status and, where
		/// idErrorMap has an entry, an error text. When matching by name, it also stores the
		/// resolved file id.
		/// </summary>
		private void EditFileExchangeTxnStateItems(Item rels, Dictionary<string, string> dictFiles, ExchangeStatus status,
			bool isId, Dictionary<string, string> idErrorMap)
		{
			string aml = "<AML>";
			string propName = (isId ? "file_id" : "file_name");
			int count = rels.getItemCount();
			for (int i = 0; i <= count - 1; i++)
			{
				Item ftTxnState = rels.getItemByIndex(i);
				// When matching by name, dictFiles must hold each row's file_name as a key, and
				// its value is taken as the file id. Either way, idErrorMap is looked up by this
				// file id.
				string fileNameOrId =
					(!isId ? dictFiles[ftTxnState.getProperty(propName)] : ftTxnState.getProperty(propName));
				string errorStr = string.Empty;

				if (idErrorMap != null && fileNameOrId != null && idErrorMap.ContainsKey(fileNameOrId))
				{
					string message = idErrorMap[fileNameOrId];
					string itemTypeId = this.Cco.Cache.GetItemTypeFromCache(CriteriaType.Name, "FileExchangeTxnState").Id;
					PropertyInfo errorPropInfo = this.Cco.Cache.GetPropertyInfoFromCache(itemTypeId, "error");
					int maxErrorLength = Conversions.ToInteger(errorPropInfo.Stored_length);

					if (message.Length > maxErrorLength)
					{
						// Named from rels.getID() and not from the single row, so all rows of one
						// batch share the log file name.
						string errorLogFile = "FileExchangeTxnState_" + rels.getID();
						this.Cco.Utilities.WriteDebug(errorLogFile, message);
						string errorMessageAddition = ". See more details in " + errorLogFile + " log file.";
						message = message.Substring(0, maxErrorLength - errorMessageAddition.Length) + errorMessageAddition;
					}

					// Uses the same CDATA splitting as the query builder, so the error text can
					// contain any characters.
					errorStr = "<error><![CDATA[" + message.Replace("]]>", "]]]]><![CDATA[>") + "]]></error>";
				}

				string fileId = string.Empty;

				if (!isId && fileNameOrId != null)
				{
					// Escaped because this value is placed as element text, not in a CDATA
					// section.
					fileId = "<file_id>" + SecurityElement.Escape(fileNameOrId) + "</file_id>";
				}

				aml = aml +
				      string.Format(CultureInfo.InvariantCulture,
					      "<Item type='FileExchangeTxnState' action='edit' id='{0}'><status>{1}</status>{2}{3}</Item>",
					      ftTxnState.getID(), status.ToString(), errorStr, fileId);
			}
			aml = aml + "</AML>";
			// All edits are sent in one AML request, and an error result throws so the caller's
			// transaction rolls back.
			Item result = this.innovatorInstance.applyAML(aml);
			if (result.isError())
			{
				throw new InnovatorServerException(result.getErrorString());
			}
		}
	}
}
