/*
 * Adapts a server CallContext to the IOM ServerConnectionBase. IOM code running inside the server
 * reaches logging, session variables, the database name, the cache, SOAP actions, license data and
 * file URLs through the current call. Most overrides forward to CCO; license and database lists
 * come from the static server configuration. Token-bearing file URLs combine the base class URL
 * with tokens from an AuthenticationBrokerImplementation that is disposed at the end of each call.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Aras.Server.Core;
using System.Web.Caching;
using System.Web;
using System.Xml;
using System.Xml.XPath;
using Aras.IOM;
using Aras.Server.Core.BrokerService;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "IOM")]
    public class IOMConnection : ServerConnectionBase
    {
        /// <summary>
        /// Set by the constructor, which rejects a null context.
        /// </summary>
        public CallContext CCO;
        
        internal IOMConnection(CallContext callContext)
        {
            if (callContext == null)
            {
                throw new ArgumentNullException("callContext");
            }
            CCO = callContext;
        }

        public override void DebugLog(string reason, object msg)
        {
            CCO.Logger.debuglog(reason, msg);
        }

        public override bool DebugLogP()
        {
            return CCO.Logger.debuglogp();
        }

        public override string getUserID()
        {
            return CCO.Variables.GetUserID();
        }

        public override string GetDatabaseName()
        {
            return CCO.DB.DatabaseName;
        }

        public override object GetOperatingParameter(string name, object defaultvalue)
        {
            return InnovatorApplication.GetOperatingParameter(CCO.SessionII, name, defaultvalue);
        }

        public override void CallAction(string actionName, XmlDocument inDom, XmlDocument outDom)
        {
            var tempOutDom = outDom;
            CCO.Utilities.ApplySoapAction(actionName, inDom, tempOutDom, false);
            if (!ReferenceEquals(outDom, tempOutDom)) // internal implementation may have switched references
            {
                if (outDom != null)
                {
                    if (tempOutDom == null || tempOutDom.DocumentElement == null)
                    {
                        outDom.LoadXml("<Empty />");
                        return;
                    }

                    var importedNode =
                        outDom.ImportNode(tempOutDom.DocumentElement, true);
                    if (outDom.DocumentElement != null)
                    {
                        outDom.ReplaceChild(
                            importedNode, outDom.DocumentElement);
                    }
                    else
                    {
                        outDom.AppendChild(importedNode);
                    }
                }
            }
        }

        public override object GetSrvContext()
        {
            return CCO.ContextII;
        }

        public override object GetFromCache(string key)
        {
            // Reads the process-wide ASP.NET cache, so entries are shared across sessions and
            // users; a missing key returns null.
            return HttpRuntime.Cache[key];
        }

        public override void InsertIntoCache(string key, object value, string path)
        {
            // The entry depends on the file at path, so changing that file evicts it. Otherwise it
            // expires 1000 days from now, with no sliding window and high priority under memory
            // pressure.
            using (var cacheDependency = new CacheDependency(path))
            {
                HttpRuntime.Cache.Insert(key, value, cacheDependency, DateTime.Now.AddDays(1000), TimeSpan.Zero, CacheItemPriority.High, null);
            }
        }
            
        public override string GetValidateUserXmlResult()
        {
            var result = "";
            // Session value stored under a fixed key; when it is absent the result is an empty
            // string, not null.
            var sessionString = CCO.SessionII["aras_validateUserXmlResult_sessionKey"];
            if (sessionString != null)
                result = Conversions.ToString(sessionString);

            return result;
        }

        public override string GetLicenseInfo(string issuer, string addonName)
        {
            var request = XML.CreateNewXMLDocument();
            var resultXML = XML.CreateNewXMLDocument();
            // The request is a bare Item with optional issuer and name children; an empty argument
            // leaves its child out.
            request.LoadXml("<Item/>");

            if (!String.IsNullOrEmpty(issuer))
            {
                var issuerNode = XML.AppendNewNode(request.DocumentElement, "issuer");
                issuerNode.InnerText = issuer;
            }

            if (!String.IsNullOrEmpty(addonName))
            {
                var nameNode = XML.AppendNewNode(request.DocumentElement, "name");
                nameNode.InnerText = addonName;
            }

            InnovatorServerConfig.GetServerConfig().GetLicenseInfo(request.DocumentElement, resultXML);

            var license = resultXML.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");
            // Null is returned both when no Result element exists and when it is empty, so callers
            // cannot tell these cases apart.
            if (license == null || String.IsNullOrEmpty(license.InnerXml))
            {
                return null;
            }
            return license.InnerXml;
        }

        public override string getFileUrl(string fileId, UrlType type)
        {
            if (fileId == null)
            {
                throw new ArgumentNullException("fileId");
            }

            // URL types other than SecurityToken return the base URL unchanged.
            var result = base.getFileUrl(fileId, type);
            if (type == UrlType.SecurityToken)
            {
                var fileParameters = new FileDownloadParameters();
                fileParameters.fileId = fileId;
                fileParameters.dbName = GetDatabaseName();
                using (var authenticationBroker = new AuthenticationBrokerImplementation(CCO))
                {
                    var securityToken = authenticationBroker.GetFileDownloadToken(fileParameters);
                    // The token is appended as an extra query parameter, giving "<base
                    // url>&token=<token>".
                    result = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}&token={1}", result, securityToken);
                }
            }
            return result;
        }

        public override System.Collections.ArrayList getFileUrls(System.Collections.ArrayList fileIds, UrlType type)
        {
            if (fileIds == null)
            {
                throw new ArgumentNullException("fileIds");
            }
            if (fileIds.Count == 0)
            {
                throw new ArgumentException("List cannot be empty. Parameter name: fileIds");
            }
            // Base URLs are always built with UrlType.Default; the token type is applied here
            // instead.
            var urls = base.getFileUrls(fileIds, UrlType.Default);

            if (type == UrlType.SecurityToken)
            {
                // One download parameter per file id, each with the current database, in the same
                // order as fileIds.
                var fileDownloadParams = new FileDownloadParameters[fileIds.Count];
                for (int i = 0; i < fileIds.Count; i++)
                {
                    fileDownloadParams[i] = new FileDownloadParameters();
                    fileDownloadParams[i].fileId = fileIds[i].ToString();
                    fileDownloadParams[i].dbName = GetDatabaseName();
                }

                using (var authenticationBroker = new AuthenticationBrokerImplementation(CCO))
                {
                    // Tokens are matched to URLs by index, so the broker's results must follow the
                    // order of fileDownloadParams.
                    var securityTokens = authenticationBroker.GetFilesDownloadTokens(fileDownloadParams);
                    for (int i = 0; i < fileIds.Count; i++)
                        urls[i] = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}&token={1}", urls[i], securityTokens[i]);
                }
            }

            return urls;
        }

        /// <summary>
        /// Credentials come from the current call's variables on every read.
        /// </summary>
        protected override string UserName
        {
            get { return CCO.Variables.GetLoginName(); }
        }

        protected override string UserPassword
        {
            get { return CCO.Variables.GetUserPassword(); }
        }

        public override string[] GetDatabases()
        {
            var dblist = InnovatorServerConfig.GetServerConfig().GetDBListAsXml();
            var doc = XML.CreateNewXMLDocument(dblist);
            var nav = doc.CreateNavigator();
            // Returns the id attribute of each DB entry in document order; a list with no entries
            // gives an empty array.
            var selectIterator = nav.Select("DBList/DB/@id");
            var result = new List<string>();
            while (selectIterator.MoveNext())
            {
                result.Add(selectIterator.Current.Value);
            }
            return result.ToArray();
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Reliability", "CA2000:Dispose objects before losing scope")]
        protected override Aras.IOME.Licensing.ILicenseManagerWebService GetLicenseManagerWebService()
        {
            // A new service object is created on each call, and the caller owns its disposal.
            return new Aras.Server.Licensing.LicenseManagerWebService(CCO);
        }
    }
}
