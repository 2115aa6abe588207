/*
 * Base class for transfers that take their settings from a FileExchange XML element and report
 * results to the Innovator server. The constructor reads the transaction id, FTP credentials,
 * directories and key pair, and clamps the worker count. InitSemaphores must run before any worker
 * calls OnFileTransferCompletedHandler, which releases one count on each semaphore. State updates
 * are posted synchronously as AML through RequestHelper, and per-file or transaction results
 * asynchronously. Each is followed by a Logoff request that uses the shared cookie provider.
 * Subclasses supply the temp directory, and Dispose closes both semaphores.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Threading;
using System.Web;
using System.Xml;
using Aras.Net;
using Aras.Server.FileExchange.DorteRo;
using Aras.Server.FileExchange.SelvaTia;

namespace Aras.Server.FileExchange.BelvoVo {
	internal abstract class TruFileTransfer : IDisposable {
		#region Fields

		/// <summary>
		/// Five resume attempts; the pause between them is 5000 milliseconds.
		/// </summary>
		internal const int NumberOfResumeAttempts = 5;
		internal const int TimeoutBetweenResumeAttempts = 5 * 1000;
		/// <summary>
		/// This is 256,000 bytes, not 256 KiB. The field is static and writable, so a change
		/// affects every transfer in the process.
		/// </summary>
		internal static int BufferSize = 256*1000;
		private static readonly object SyncRoot = new object();
		private static volatile ICookieContainerProvider _cookieContainerProvider;

		/// <summary>
		/// Upper bound on concurrent transfers; the constructor clamps the requested count into the
		/// range 1 to MaxThreads.
		/// </summary>
		private const int MaxThreads = 5;

		#region Constant

		protected const string Action = "ACTION";
		protected const string Transid = "TRANSID";
		protected const string Receiver = "RECEIVER";
		protected const string Sender = "SENDER";
		protected const string Metadata = "METADATA";
		protected const string ReceiverUserid = "RECEIVERUSERID";
		protected const string PublicKey = "PUBLICKEY";
		protected const string PrivateKey = "RECEIVERPRIVATEKEY";
		protected const string Filelist = "FILELIST";
		protected const string File = "FILE";
		protected const string OutputFile = "OUTPUTFILE";
		protected const string InputFile = "INPUTFILE";

		#endregion

		/// <summary>
		/// Lazily creates one cookie provider shared by every transfer in the process. The second
		/// null check under the lock stops two threads that both saw null from each creating a
		/// provider. volatile makes the published reference visible to threads that read it without
		/// taking the lock.
		/// </summary>
		internal static ICookieContainerProvider CookieContainerProvider {
			get {
				if (_cookieContainerProvider == null) {
					lock (SyncRoot) {
						if (_cookieContainerProvider == null) {
							_cookieContainerProvider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider();
						}
					}
				}
				return _cookieContainerProvider;
			}
		}

		protected HttpContext HttpContext;
		protected XmlDocument IdDom;
		protected string TransactionId;

		protected string CommunityPublicKey;
		protected string CommunityPrivateKey;
		protected string FtpHost;
		protected string FtpUser;
		protected string FtpPassword;
		protected string FtpUploadDirectory;
		protected string FtpDownloadDirectory;

		protected Semaphore MaxThreadsSemaphore;
		protected Semaphore TotalFilesSemaphore;

		protected int MaxCount;

		#endregion Fields

		#region Methods

		protected abstract string GetTempDir();

		/// <summary>
		/// Adds one attribute per entry to the root element, replacing any attribute of the same
		/// name. Entries are skipped when the document has no root element.
		/// </summary>
		internal static void AddAttributeToXmlDocument(XmlDocument doc, IDictionary<string, string> dictionary) {
			foreach (var item in dictionary) {
				var attr = doc.CreateAttribute(item.Key);
				attr.Value = item.Value;
				if (doc.DocumentElement != null)
					doc.DocumentElement.SetAttributeNode(attr);
			}
		}

		/// <summary>
		/// Appends one child element per entry, with the value stored as escaped text. An empty
		/// value gives an empty element, which SendResultToInnovatorServer uses as its
		/// Relationships placeholder.
		/// </summary>
		internal static void AddNodeToXmlDocument(XmlDocument doc, XmlNode root, IDictionary<string, string> dictionary) {
			foreach (var item in dictionary) {
				XmlElement node = doc.CreateElement(item.Key);
				node.InnerText = item.Value;
				root.AppendChild(node);
			}
		}

		/// <summary>
		/// Every child element read here must exist under the FileExchange root; otherwise the
		/// SelectSingleNode chain throws NullReferenceException.
		/// </summary>
		protected TruFileTransfer(HttpContext context, XmlDocument data, int threads) {
			HttpContext = context;
			IdDom = data;
			XmlNode idsNode = data.SelectSingleNode("FileExchange");
			TransactionId = idsNode.SelectSingleNode("txn_id").InnerText;
			FtpUser = idsNode.SelectSingleNode("user_name").InnerText;
			FtpPassword = idsNode.SelectSingleNode("user_pwd").InnerText;
			FtpHost = idsNode.SelectSingleNode("host").InnerText;
			FtpUploadDirectory = idsNode.SelectSingleNode("upload_dir").InnerText;
			FtpDownloadDirectory = idsNode.SelectSingleNode("download_dir").InnerText;
			CommunityPublicKey = idsNode.SelectSingleNode("free_comunity_public_key").InnerText;
			CommunityPrivateKey = idsNode.SelectSingleNode("free_comunity_private_key").InnerText;
			// Clamps the worker count, for example 0 gives 1, 8 gives MaxThreads (5), and 3 stays
			// 3.
			if (threads < 1) { MaxCount = 1; } else if (threads > MaxThreads) { MaxCount = MaxThreads; } else { MaxCount = threads; }
		}

		/// <summary>
		/// Sets a new status on one file relationship by posting a FileExchangeTxn item that nests
		/// a FileExchangeTxnState item, keyed by the root's fex_txn_id attribute. It reuses the
		/// caller's user, password and database headers, waits for the reply, and then logs off.
		/// Nothing is sent when the document has no FileExchange root.
		/// </summary>
		protected void UpdateFileExchangeTxnState(string relationshipFileId, ExchangeStatus state, FileExchangeTxnType transactionType) {
			XmlNode rootNode = IdDom.SelectSingleNode("FileExchange");
			if (rootNode != null) {
				var fex_txn_id = rootNode.Attributes["fex_txn_id"].Value;
				// The transaction type is lowercased, so a Download transaction is written as
				// txn_type download.
				string soapBody = string.Format(CultureInfo.InvariantCulture, "<Item type='FileExchangeTxn' id='{0}'>" +
					"\t<txn_type>{1}</txn_type>" +
					"\t<service_provider>{2}</service_provider>" +
					"\t<Relationships>" +
						"\t\t<Item type='FileExchangeTxnState' id='{3}'>" +
							"\t\t\t<status>{4}</status>" +
						"\t\t</Item>" +
					"\t</Relationships></Item>",
					fex_txn_id, transactionType.ToString().ToLower(CultureInfo.InvariantCulture), TelrivexCoreConstants.TelrivexServiceProvider, relationshipFileId, state.ToString());
				var request = HttpContext.Request;
				string innovatorServerUrl = Utils.GetInnovatorServerUrl(HttpContext);
				var headerData = new FileExchangeHeaderData(CookieContainerProvider, new Uri(innovatorServerUrl), "ProcessFileTransferResult", request.Headers.Get(RequestHelper.HeaderUser),
					request.Headers.Get(RequestHelper.HeaderPassword), request.Headers.Get(RequestHelper.HeaderDatabase), true);
				RequestHelper.SendSyncRequest(new Uri(innovatorServerUrl), soapBody, CookieContainerProvider, SetHeaders, headerData);
				LogOff(headerData);
			}
		}

		/// <summary>
		/// Resolves to a Telrivex folder under the vault's local path, which is read from
		/// application state.
		/// </summary>
		protected string GetTempDirRoot() {
			var vaultPath = GetVaultLocalPath();
			return Path.Combine(vaultPath, "Telrivex");
		}

		private string GetVaultLocalPath() {
			return Convert.ToString(HttpContext.Application["LocalPath"], CultureInfo.InvariantCulture);
		}

		protected static void EncryptFiles(string configPath) {
			FileEncryptionAndDecryption.FileEncryptOrDecrypt(configPath);
		}

		/// <summary>
		/// Called once per finished file. It frees a worker slot on MaxThreadsSemaphore and counts
		/// one completion on TotalFilesSemaphore. Calling it more often than InitSemaphores allows
		/// throws SemaphoreFullException.
		/// </summary>
		protected void OnFileTransferCompletedHandler() {
			//Release the semaphores that this thread entered
			MaxThreadsSemaphore.Release();
			TotalFilesSemaphore.Release();
		}

		/// <summary>
		/// Initializes the semaphores
		/// </summary>
		/// <param name="totalCount">Total number of files to transfer</param>
		protected void InitSemaphores(int totalCount) {
			// All MaxCount worker slots start free, so up to MaxCount transfers can hold a slot at
			// once.
			MaxThreadsSemaphore = new Semaphore(MaxCount, MaxCount);
			// The completion counter starts at 0 and can reach totalCount. totalCount must be at
			// least 1, or the Semaphore constructor throws.
			TotalFilesSemaphore = new Semaphore(0, totalCount);
		}

		/// <summary>
		/// Cleanup temp files of the transaction
		/// </summary>
		protected void CleanupTempFiles() {
			var tempDir = GetTempDir();
			// Only files carrying this transaction's prefix are deleted. For transaction id T1,
			// the pattern T1_* matches T1_part.dat but not T10.dat.
			var fileNames = Directory.GetFiles(tempDir, string.Format(CultureInfo.InvariantCulture, "{0}_*", TransactionId));
			foreach (string file in fileNames) {
				System.IO.File.Delete(file);
			}
		}

		protected string GetPathFromId(string fileId) {
			return Utils.GetFileDirectory(GetVaultLocalPath(), HttpContext.Request.Headers.Get(RequestHelper.HeaderDatabase), fileId, (string[])HttpContext.Application["vault_tree_config"], false);
		}

		/// <summary>
		/// HttpUtility.UrlEncode writes spaces as '+' and a literal plus as %2b, so the replacement
		/// turns only spaces into %20. For example "my file+1.txt" becomes "my%20file%2b1.txt". A
		/// null name returns null.
		/// </summary>
		protected static string EncodeFileName(string fileName) {
			fileName = HttpUtility.UrlEncode(fileName);
			if (fileName != null) {
				fileName = fileName.Replace("+", "%20");
			}

			return fileName;
		}

		/// <summary>
		/// Reports the result for one file, or for the whole transaction when truFile is null, as
		/// an AML FileExchangeTxn item. The item is posted asynchronously with the caller's
		/// credential headers. The logoff happens in OnCompleteSendingFileExchangeResult once the
		/// reply or a fault arrives.
		/// </summary>
		protected void SendResultToInnovatorServer(FileExchangeTxnType transactionType, TruFileInfo truFile, Exception ex) {
			var request = HttpContext.Request;
			string user = request.Headers.Get(RequestHelper.HeaderUser);
			string password = request.Headers.Get(RequestHelper.HeaderPassword);
			string database = request.Headers.Get(RequestHelper.HeaderDatabase);

			string fexTxnId = IdDom.SelectSingleNode("FileExchange").Attributes["fex_txn_id"].Value;
			string error = string.Empty;
			ExchangeStatus status = ExchangeStatus.Success;
			// The error text walks the inner exception chain, giving for example "Timeout >> Inner
			// Exception: Socket closed". Any exception switches the status to ErrorOccurred.
			if (ex != null) {
				error = ex.Message;
				while (ex.InnerException != null) {
					error += " >> Inner Exception: " + ex.InnerException.Message;
					ex = ex.InnerException;
				}
				status = ExchangeStatus.ErrorOccurred;
			}

			var innovatorUrl = Utils.GetInnovatorServerUrl(HttpContext);
			var uri = new Uri(innovatorUrl);

			var resultDoc = WindowsAuthenticationHelper.CreateXmlDocument();
			resultDoc.LoadXml("<Item />");
			IDictionary<string, string> inuputValues;
			inuputValues = new Dictionary<string, string> { { "type", "FileExchangeTxn" }, { "id", fexTxnId } };
			AddAttributeToXmlDocument(resultDoc, inuputValues);

			// The empty Relationships element is filled below when a file is given. txn_status is
			// added to the transaction item only when there is no file or there is an error, so a
			// successful file result omits it.
			inuputValues = new Dictionary<string, string> { { "txn_type", transactionType.ToString().ToLower(CultureInfo.InvariantCulture) }, { "service_provider", TelrivexCoreConstants.TelrivexServiceProvider }, { "error", error }, { "Relationships", string.Empty } };
			if (truFile == null || ex != null)
				inuputValues.Add("txn_status", status.ToString());
			AddNodeToXmlDocument(resultDoc, resultDoc.DocumentElement, inuputValues);

			if (truFile != null) {
				var relDoc = WindowsAuthenticationHelper.CreateXmlDocument();
				relDoc.LoadXml("<Item />");
				inuputValues.Clear();
				inuputValues.Add("type", "FileExchangeTxnState");
				inuputValues.Add("id", truFile.RelId);

				AddAttributeToXmlDocument(relDoc, inuputValues);

				inuputValues = new Dictionary<string, string> { { "file_id", truFile.FileId }, { "file_name", truFile.FileName }, { "status", status.ToString() }, { "error", error } };

				// Only a successful download with a file id adds the size, MIME type, file type
				// and checksum, read from the file in the vault folder for that id. Index 0 of the
				// type info is used as the MIME type and index 1 as the file type.
				if (transactionType == FileExchangeTxnType.Download && !string.IsNullOrEmpty(truFile.FileId) && string.IsNullOrEmpty(error)) {
					var fileInfo = new FileInfo(Path.Combine(GetPathFromId(truFile.FileId), truFile.FileName));
					string[] fileTypeInfoItems = Utils.GetFileTypeInfo(truFile.FileName, HttpContext, CookieContainerProvider, database, SetHeaders,
																		new FileExchangeHeaderData(CookieContainerProvider, uri, "GetItem", user, password, database, true));
					inuputValues.Add("file_size", fileInfo.Length.ToString(CultureInfo.InvariantCulture));
					inuputValues.Add("mimetype", fileTypeInfoItems[0]);
					inuputValues.Add("file_type", fileTypeInfoItems[1]);
					inuputValues.Add("file_checksum", Aras.Utils.EasyFileInfo.GetFileChecksum(fileInfo.FullName));
				}
				AddNodeToXmlDocument(relDoc, relDoc.DocumentElement, inuputValues);

				var relationshipsNode = resultDoc.SelectSingleNode("Item/Relationships");
				// Replaces the placeholder's content with the whole relationship item.
				if (relationshipsNode != null)
					relationshipsNode.InnerXml = relDoc.OuterXml;
			}
			RequestHelper.SendAsyncRequest(uri, resultDoc.OuterXml, CookieContainerProvider, OnCompleteSendingFileExchangeResult, SetHeaders,
				new FileExchangeHeaderData(CookieContainerProvider, uri, "ProcessFileTransferResult", user, password, database, true));
		}

		private void OnCompleteSendingFileExchangeResult(AsyncResponseState result) {
			// result.Data is the header object passed to SendAsyncRequest. The copying constructor
			// keeps only the base values, so the cookie provider is copied over explicitly for the
			// logoff.
			var logofData = new FileExchangeHeaderData((HttpHeaderData)result.Data) { SOAPAction = "Logoff", AutoAuth = false, Cookies = ((FileExchangeHeaderData)result.Data).Cookies };

			LogOff(logofData);
		}

		/// <summary>
		/// Turns the given header data into a Logoff request without auto-authentication, changing
		/// the object in place, and sends it synchronously to the current server URL.
		/// </summary>
		private void LogOff(FileExchangeHeaderData data) {
			data.SOAPAction = "Logoff";
			data.AutoAuth = false;
			string innovatorServerUrl = Utils.GetInnovatorServerUrl(HttpContext);
			data.InnovatorUri = new Uri(innovatorServerUrl);
			RequestHelper.SendSyncRequest(data.InnovatorUri, "<logoff skip_unlock='1'/>", data.Cookies, SetHeaders, data);
		}

		/// <summary>
		/// Header callback for RequestHelper. data must be an HttpHeaderData, and only its
		/// non-empty values become headers.
		/// </summary>
		private static void SetHeaders(HttpWebRequest webRequest, object data) {
			var headerData = (HttpHeaderData)data;
			RequestHelper.SetStandardHeaders(webRequest, headerData.SOAPAction, headerData.User, headerData.Password, headerData.Database);
		}

		internal static bool EnableSsl(Uri uri) {
			return uri.AbsoluteUri.StartsWith("ftp", StringComparison.OrdinalIgnoreCase);
		}

		internal static string TransformHostName(string host) {
			if(host.EndsWith("/", StringComparison.OrdinalIgnoreCase)) {
				host = host.Substring(0, host.Length - 1);
			}

			if(host.StartsWith("ftp", StringComparison.OrdinalIgnoreCase) && host.StartsWith("ftps", StringComparison.OrdinalIgnoreCase)) {
				host = "ftp" + host.Substring(4, host.Length - 4);
			}

			return host;
		}

		#region Ftp

		/// <summary>
		/// Builds a request with this transfer's FTP credentials. All requests share one connection
		/// group and keep-alive, with the host's service point limited to one connection. An empty
		/// WebProxy sends them directly instead of through the system proxy.
		/// </summary>
		internal FtpWebRequest CreateFtpWebRequest(Uri uri, string method) {
			var request = (FtpWebRequest)WebRequest.Create(uri);
			request.Credentials = new NetworkCredential(FtpUser, FtpPassword);
			request.Method = method;
			request.EnableSsl = EnableSsl(uri);
			request.KeepAlive = true;
			request.ServicePoint.ConnectionLimit = 1;
			request.ConnectionGroupName = "UploadToTelrivex";
			request.Proxy = new WebProxy();
			return request;
		}

		#endregion

		#region IDisposable Members

		/// <summary>
		/// Closes and clears both semaphores, so a second Dispose finds them null and does nothing.
		/// Disposing before InitSemaphores has run does nothing either.
		/// </summary>
		private void Dispose(bool disposing) {
			if (!disposing) return;
			if (MaxThreadsSemaphore != null) {
				MaxThreadsSemaphore.Close();
				MaxThreadsSemaphore = null;
			}
			if (TotalFilesSemaphore != null) {
				TotalFilesSemaphore.Close();
				TotalFilesSemaphore = null;
			}
		}

		public void Dispose() {
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		#endregion
		#endregion Methods
	}
}
