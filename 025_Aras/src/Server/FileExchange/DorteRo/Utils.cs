using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Web;
using System.Xml;
using Aras.IOM;
using Aras.Net;
using Aras.Server;

namespace Aras.Server.FileExchange.DorteRo
{
    /// <summary>
    /// The server side of the TruCore provider: the package's vault files, the FileExchangeTxn
    /// items and the requests to a vault's Telrivex service page.
    /// </summary>
    internal class Utils
    {
        private const string TelrivexServicePage = "TelrivexService.aspx";

        private readonly Innovator _innovator;
        private readonly IServerConnection _serverConnection;
        private readonly Uri _innovatorServerUrl;
        private readonly ICookieContainerProvider _cookieContainerProvider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider();

        internal Utils(Innovator innovator, IServerConnection serverConnection, Uri innovatorServerUrl)
        {
            _innovator = innovator;
            _serverConnection = serverConnection;
            _innovatorServerUrl = innovatorServerUrl;
        }

        /// <summary>
        /// The vault files of the package's FileExchangePackageFile relationships.
        /// </summary>
        internal ICollection<Item> GetPkgFilesInfo(Item fileExchangePackage)
        {
            Item packageFiles = fileExchangePackage.getRelationships("FileExchangePackageFile");
            var ids = new List<string>();
            for (int i = 0; i < packageFiles.getItemCount(); i++)
            {
                ids.Add(packageFiles.getItemByIndex(i).getRelatedItemID());
            }
            return GetFileInfoForIDs(string.Join(",", ids.ToArray()));
        }

        /// <summary>
        /// The File items of a comma-separated id list, each with its Located relationships and their
        /// vaults' URL patterns. An empty list gives no files.
        /// </summary>
        internal ICollection<Item> GetFileInfoForIDs(string fileIds)
        {
            var result = new List<Item>();
            if (string.IsNullOrEmpty(fileIds))
            {
                return result;
            }

            Item files = _innovator.newItem("File", "get");
            files.setAttribute("idlist", fileIds);
            files.setAttribute("select", "filename, file_size, checksum");
            Item located = _innovator.newItem("Located", "get");
            located.setAttribute("select", "file_version, related_id(vault_url_pattern)");
            files.addRelationship(located);
            files = files.apply();
            if (files.isError())
            {
                throw new TruExchangeServiceException(files.getErrorString());
            }

            for (int i = 0; i < files.getItemCount(); i++)
            {
                result.Add(files.getItemByIndex(i));
            }
            return result;
        }

        /// <summary>
        /// The vault id of the first Located that holds the file's newest version (the highest
        /// file_version).
        /// </summary>
        internal static string GetFirstNotStaleVault(Item file, Item allLocated)
        {
            Item newest = null;
            long newestVersion = long.MinValue;
            for (int i = 0; i < allLocated.getItemCount(); i++)
            {
                Item located = allLocated.getItemByIndex(i);
                long version;
                if (!long.TryParse(located.getProperty("file_version"), NumberStyles.Integer, CultureInfo.InvariantCulture, out version))
                {
                    version = long.MaxValue;
                }
                if (version > newestVersion)
                {
                    newestVersion = version;
                    newest = located;
                }
            }

            if (newest == null)
            {
                throw new TruExchangeServiceException("The file '" + file.getProperty("filename") + "' (ID='" + file.getID() + "') is in no vault");
            }
            return newest.getRelatedItemID();
        }

        /// <summary>
        /// A new FileExchangeTxn of this provider, not yet applied, with one NotStarted
        /// FileExchangeTxnState per file.
        /// </summary>
        internal Item CreateFileExchangeTxn(IEnumerable<Item> files, Item fileExchangePackage, FileExchangeTxnType txnType, string data, string comments)
        {
            Item txn = _innovator.newItem("FileExchangeTxn", "add");
            txn.setProperty("txn_type", txnType.ToString());
            txn.setProperty("service_provider", TelrivexCoreConstants.TelrivexServiceProvider);
            txn.setProperty("txn_status", ExchangeStatus.NotStarted.ToString());
            txn.setProperty("transfer_attempts", "0");
            txn.setProperty("data", data);
            if (comments != null)
            {
                txn.setProperty("comments", comments);
            }
            if (fileExchangePackage != null)
            {
                txn.setProperty("package", fileExchangePackage.getID());
            }

            foreach (Item file in files)
            {
                Item state = _innovator.newItem("FileExchangeTxnState", "add");
                state.setProperty("file_name", file.getProperty("filename"));
                // Downloaded files have no vault file yet; the vault reports one when it has stored it.
                if (txnType == FileExchangeTxnType.Upload)
                {
                    state.setProperty("file_id", file.getID());
                }
                state.setProperty("status", ExchangeStatus.NotStarted.ToString());
                txn.addRelationship(state);
            }
            return txn;
        }

        internal Item GetTxnWithRequiredInfo(string fileExchangeTxnId)
        {
            Item txn = _innovator.newItem("FileExchangeTxn", "get");
            txn.setID(fileExchangeTxnId);
            txn.setAttribute("config_path", ".|FileExchangeTxnState");
            txn.setAttribute("levels", "1");
            txn.setAttribute("select", "txn_number, txn_status, txn_type, data, transfer_attempts,|file_name, file_id, status");
            return txn.apply();
        }

        /// <summary>
        /// Sets the transaction's status and error text; on ErrorOccurred the states still
        /// InProgress become ErrorOccurred too. The edit goes through the connection, or, when a
        /// server URL is given, to that server with the given headers.
        /// </summary>
        internal void UpdateFileExchangeTxn(string fileExchangeTxnId, ExchangeStatus status, string message, Uri innovatorServerUrl, HttpHeaderData headerData)
        {
            Item txn = _innovator.newItem("FileExchangeTxn", "edit");
            txn.setID(fileExchangeTxnId);
            txn.setProperty("txn_status", status.ToString());
            if (!string.IsNullOrEmpty(message))
            {
                txn.setProperty("error", message);
            }

            if (status == ExchangeStatus.ErrorOccurred)
            {
                Item states = _innovator.newItem("FileExchangeTxnState", "get");
                states.setProperty("source_id", fileExchangeTxnId);
                states.setAttribute("select", "status");
                states = states.apply();
                for (int i = 0; i < states.getItemCount(); i++)
                {
                    Item state = states.getItemByIndex(i);
                    if (state.getProperty("status") == ExchangeStatus.InProgress.ToString())
                    {
                        state.setAction("edit");
                        state.setProperty("status", ExchangeStatus.ErrorOccurred.ToString());
                        txn.addRelationship(state);
                    }
                }
            }

            Item result;
            if (innovatorServerUrl == null)
            {
                result = txn.apply();
            }
            else
            {
                XmlDocument reply = RequestHelper.SendSyncRequest(innovatorServerUrl, txn.node.OuterXml, _cookieContainerProvider, SetHeaders, headerData);
                result = _innovator.newItem();
                result.loadAML(reply.OuterXml);
            }

            if (result.isError())
            {
                throw new TruExchangeServiceException(result.getErrorString());
            }
        }

        /// <summary>
        /// The vault of the current user, with its URL pattern.
        /// </summary>
        internal Item GetUserDefaultVaultUrl()
        {
            Item user = _innovator.newItem("User", "get");
            user.setID(_innovator.getUserID());
            user.setAttribute("select", "default_vault(vault_url_pattern)");
            user = user.apply();
            Item vault = user.isError() ? null : user.getPropertyItem("default_vault");
            if (vault == null)
            {
                throw new TruExchangeServiceException("The current user has no default vault");
            }
            return vault;
        }

        /// <summary>
        /// Posts the request to the Telrivex service page beside the vault's URL and waits for its
        /// reply, at most timeout milliseconds. A failed request gives a SOAP fault as the reply.
        /// The caller's credential headers go along, so the vault can report back to the server.
        /// </summary>
        internal XmlDocument SendAsycRequestToTelrivexService(string vaultUrlPattern, string xml, string soapAction, int timeout)
        {
            var url = new Uri(TransformUrl(vaultUrlPattern), TelrivexServicePage);
            HttpRequest request = HttpContext.Current == null ? null : HttpContext.Current.Request;
            var headerData = new HttpHeaderData(soapAction,
                request == null ? null : request.Headers[RequestHelper.HeaderUser],
                request == null ? null : request.Headers[RequestHelper.HeaderPassword],
                request == null ? _serverConnection.GetDatabaseName() : request.Headers[RequestHelper.HeaderDatabase]);

            XmlDocument reply = null;
            var done = new ManualResetEvent(false);
            RequestHelper.SendAsyncRequest(url, xml, _cookieContainerProvider, state =>
            {
                reply = state.Doc;
                done.Set();
            }, SetHeaders, headerData, timeout, EndRequestStream);

            if (!done.WaitOne(timeout))
            {
                return RequestHelper.MakeFault(string.Format(CultureInfo.InvariantCulture,
                    "The vault's Telrivex service '{0}' did not answer within {1} s", url, timeout / 1000), false);
            }
            return reply;
        }

        /// <summary>
        /// Writes the request body and asks for the reply, as RequestHelper does; a vault that can't
        /// be reached answers with a fault too, rather than failing on the pool thread.
        /// </summary>
        private static void EndRequestStream(IAsyncResult asyncResult)
        {
            var state = (AsyncRequestState)asyncResult.AsyncState;
            try
            {
                using (Stream stream = state.WebRequest.EndGetRequestStream(asyncResult))
                {
                    stream.Write(state.Xml, 0, state.Xml.Length);
                }
                RequestHelper.RegisterTimeout(state.WebRequest.BeginGetResponse(RequestHelper.ResponseCallback, state), state.WebRequest);
            }
            catch (Exception e)
            {
                state.ResponseCallback(new AsyncResponseState(state.Data, RequestHelper.MakeFault(e.Message, false), Encoding.UTF8.GetString(state.Xml)));
            }
        }

        private static void SetHeaders(HttpWebRequest request, object data)
        {
            var headerData = (HttpHeaderData)data;
            RequestHelper.SetStandardHeaders(request, headerData.SOAPAction, headerData.User, headerData.Password, headerData.Database);
        }

        /// <summary>
        /// The vault URL with its $[...] variables resolved by the server (TransformVaultServerURL);
        /// a relative URL is taken relative to the server's.
        /// </summary>
        private Uri TransformUrl(string vaultUrlPattern)
        {
            string url = vaultUrlPattern;
            if (url.IndexOf('$') >= 0)
            {
                XmlDocument inDom = WindowsAuthenticationHelper.CreateXmlDocument();
                inDom.AppendChild(inDom.CreateElement("url")).InnerText = url;
                XmlDocument outDom = WindowsAuthenticationHelper.CreateXmlDocument();
                _serverConnection.CallAction("TransformVaultServerURL", inDom, outDom);
                XmlNode result = outDom.SelectSingleNode("//*[local-name()='Result']");
                url = result != null ? result.InnerText : url;
            }
            return new Uri(_innovatorServerUrl, url);
        }
    }
}
