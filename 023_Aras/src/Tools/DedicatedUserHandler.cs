/*
 * Serves an ASP.NET page that carries out one SharePoint operation for the caller, chosen by
 * request headers. On Load, InitVariables reads the SP-Action and SP-Url headers into the Action
 * and URL fields and fills Credentials, either from SP-User, SP-Password and SP-Domain headers or,
 * when SP-User is absent, from a configured dedicated user. The action switch runs only if that
 * step succeeds. GetDocumentLibraries answers with an XML list of libraries, and TransferFile
 * either streams one document into the response or stores the request body as that document.
 * Failures are reported through the HTTP status code and status description, not in the body.
 */
using System;
using System.Collections;
using System.Diagnostics.CodeAnalysis;
using System.Net;
using System.Web;
using System.Web.Configuration;
using System.Xml;
using Aras.Net;
using Aras.Server.Core;

namespace Aras.Tools
{
    /// <summary>
    /// The three protected fields are state shared across one request: InitVariables sets them, and
    /// the action methods read them afterwards. Subclasses override SPHandler_Load and
    /// InitVariables to change how credentials are obtained.
    /// </summary>
    public class DedicatedUserHandler : System.Web.UI.Page
    {
        protected string Action;
        protected string URL;
        /// <summary>
        /// Set by InitVariables before any action method runs, and handed to every SPConnector
        /// built for this request.
        /// </summary>
        protected ICredentials Credentials;

        public DedicatedUserHandler()
        {
            // All work happens in the Load event, so the handler is attached here. It is virtual
            // so a subclass can wrap the whole request.
            this.Load += new EventHandler(SPHandler_Load);
        }

        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters")]
        protected virtual void SPHandler_Load(object sender, EventArgs e)
        {
            // A false return means InitVariables has already set a 500 status with the reason, so
            // nothing more is written.
            if (InitVariables())
            {
                switch (Action)
                {
                    case "GetDocumentLibraries":
                        GetDocumentLibraries();
                        break;

                    // Both transfer actions share the same lookup of site, library and document.
                    // TransferFile checks Action again to pick the direction.
                    case "DownloadFile":
                    case "UploadFile":
                        TransferFile();
                        break;

                    default:
                        // Action names are compared case-sensitively. Any other value yields 500
                        // with the name echoed in the description.
                        SetResponseErrorMessage("Action '" + Action + "' is not supported.");
                        break;
                }
            }
        }

        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters")]
        protected virtual bool InitVariables()
        {
            // Each header is checked for presence and then URL-decoded, so clients must
            // percent-encode values such as a URL containing spaces.
            if (Request.Headers["SP-Action"] == null)
            {
                SetResponseErrorMessage("Couldn't find 'SP-Action' field.");
                return false;
            }
            Action = HttpUtility.UrlDecode(Request.Headers["SP-Action"]);

            if (Request.Headers["SP-Url"] == null)
            {
                SetResponseErrorMessage("Couldn't find 'SP-Url' field.");
                return false;
            }
            URL = HttpUtility.UrlDecode(Request.Headers["SP-Url"]);

            // With no SP-User header, the request asks for the dedicated user. Otherwise all three
            // of user, password and domain must be supplied.
            if (Request.Headers["SP-User"] == null)
            {
                // The dedicated user's credentials go only to the document library that the
                // DedicatedUserUrl setting names, compared as GetSite compares site addresses.
                string dedicatedUserUrl = WebConfigurationManager.AppSettings["DedicatedUserUrl"];
                if (dedicatedUserUrl == null || SPConnector.EscapeUrl(URL).ToUpperInvariant() != SPConnector.EscapeUrl(dedicatedUserUrl).ToUpperInvariant())
                {
                    SetResponseErrorMessage("The dedicated user can't be used for '" + URL + "'.");
                    return false;
                }
                // The handler runs on the current request before its credentials are read, and is
                // disposed when the block ends.
                using (SPHttpHandler sppage = new SPHttpHandler())
                {
                    sppage.ProcessRequest(HttpContext.Current);
                    Credentials = sppage.GetDedicatedUserCredentials();
                }
                return true;
            }
            else
            {
                // SP-User is known to be present here, but GetCredentialsFromRequest validates all
                // three credential headers itself.
                return GetCredentialsFromRequest();
            }
        }

        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters")]
        private bool GetCredentialsFromRequest()
        {
            if (Request.Headers["SP-User"] == null)
            {
                SetResponseErrorMessage("Couldn't find 'SP-User' field.");
                return false;
            }
            if (Request.Headers["SP-Password"] == null)
            {
                SetResponseErrorMessage("Couldn't find 'SP-Password' field.");
                return false;
            }
            if (Request.Headers["SP-Domain"] == null)
            {
                SetResponseErrorMessage("Couldn't find 'SP-Domain' field.");
                return false;
            }

            String userName = HttpUtility.UrlDecode(Request.Headers["SP-User"]);
            String userPassword = HttpUtility.UrlDecode(Request.Headers["SP-Password"]);
            String userDomain = HttpUtility.UrlDecode(Request.Headers["SP-Domain"]);
            // The three decoded values become one NetworkCredential, used for every SharePoint
            // call in this request.
            Credentials = new NetworkCredential(userName, userPassword, userDomain);
            return true;
        }

        /// <summary>
        /// Only sets status 500 and the description; it does not end the response, so each caller
        /// returns right after calling it.
        /// </summary>
        protected void SetResponseErrorMessage(string message)
        {
            Response.StatusCode = 500;
            Response.StatusDescription = message;
        }

        /// <summary>
        /// Maps a WebException to a status. It gives 404 when the server couldn't be reached (name
        /// resolution, connect or send failure) or answered 404, and 500 otherwise. The exception
        /// message becomes the description. A null exception leaves the response untouched.
        /// </summary>
        protected void SetResponseErrorMessage(WebException ex)
        {
            if (ex == null) return;

            Response.StatusCode = 500;
            if (ex.Status == WebExceptionStatus.NameResolutionFailure ||
                ex.Status == WebExceptionStatus.ConnectFailure ||
                ex.Status == WebExceptionStatus.SendFailure)
            {
                Response.StatusCode = 404;
            }
            else if (ex.Response != null && ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.NotFound)
            {
                Response.StatusCode = 404;
            }
            Response.StatusDescription = ex.Message;
        }

        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters")]
        protected void GetDocumentLibraries()
        {
            try
            {
                // SPConnector drops one trailing slash from URL. GetSite then searches for the
                // same address among the root web and its subwebs.
                SPConnector connector = new SPConnector(URL, Credentials);
                if (connector == null)
                {
                    SetResponseErrorMessage("Couldn't create connection with SharePoint.");
                    return;
                }

                // Null means no web in that collection has this address, compared
                // case-insensitively.
                SPSite site = connector.GetSite(URL);
                if (site == null)
                {
                    SetResponseErrorMessage("Couldn't get SharePoint Site at " + URL);
                    return;
                }

                ArrayList list = site.GetDocumentLibraries();
                if (list == null)
                {
                    SetResponseErrorMessage("Couldn't get SharePoint Document Libraries list at " + URL);
                    return;
                }

                // Builds a docLibs root holding one lib element per library, with the library's
                // Title as name and its Id as id. An empty list gives a docLibs element with no
                // children.
                XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
                XmlElement docLibsElement = doc.CreateElement("docLibs");

                foreach (SPDocumentLibrary lib in list)
                {
                    XmlElement element = doc.CreateElement("lib");

                    XmlAttribute nameAttr = doc.CreateAttribute("name");
                    nameAttr.Value = lib.Title;
                    XmlAttribute guidAttr = doc.CreateAttribute("id");
                    guidAttr.Value = lib.Id;

                    element.Attributes.Append(nameAttr);
                    element.Attributes.Append(guidAttr);

                    docLibsElement.AppendChild(element);
                }

                doc.AppendChild(docLibsElement);

                Response.AddHeader("Content-Type", "text/xml");
                // The serialized XML is the whole response body, sent as text/xml.
                Response.Write(doc.InnerXml);
            }
            catch (WebException ex)
            {
                SetResponseErrorMessage(ex);
            }
            catch (UnauthorizedAccessException ex)
            {
                // Access errors keep status 500 with their message. Exception types other than
                // these two are not caught here and leave the page.
                SetResponseErrorMessage(ex.Message);
            }
        }

        [SuppressMessage("Microsoft.Naming", "CA2204:Literals should be spelled correctly")]
        [SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters")]
        protected void TransferFile()
        {
            // The library id and document name come from two more headers, and both are checked
            // before any SharePoint call is made.
            if (Request.Headers["SP-DocLibId"] == null)
            {
                SetResponseErrorMessage("Couldn't find 'SP-DocLibId' field.");
                return;
            }
            String libId = HttpUtility.UrlDecode(Request.Headers["SP-DocLibId"]);

            if (Request.Headers["SP-DocName"] == null)
            {
                SetResponseErrorMessage("Couldn't find 'SP-DocName' field.");
                return;
            }
            String docName = HttpUtility.UrlDecode(Request.Headers["SP-DocName"]);

            try
            {
                SPConnector connector = new SPConnector(URL, Credentials);

                if (connector == null)
                {
                    SetResponseErrorMessage("Couldn't create connection with SharePoint.");
                    return;
                }

                SPSite site = connector.GetSite(URL);

                if (site == null)
                {
                    SetResponseErrorMessage("Couldn't get SharePoint Site at " + URL);
                    return;
                }

                SPDocumentLibrary lib = site.GetDocumentLibrary(libId);

                if (lib == null)
                {
                    SetResponseErrorMessage("Couldn't get SharePoint Document Library with id=" + libId);
                    return;
                }

                SPDocument file = lib.GetDocumentByName(docName, null);

                if (file == null)
                {
                    // A missing document is reported as 500 with its name, not as 404.
                    SetResponseErrorMessage("Couldn't get SharePoint Document '" + docName + "'");
                    return;
                }

                // Download copies the stored file into this page's response. Upload sends the raw
                // request body as the document's new content.
                if (Action == "DownloadFile")
                {
                    file.DownloadFile(Response);
                }
                else if (Action == "UploadFile")
                {
                    file.UploadFile(Request.InputStream);
                }
                else
                {
                    SetResponseErrorMessage("Action '" + Action + "' is not supported.");
                }
            }
            catch (WebException ex)
            {
                SetResponseErrorMessage(ex);
            }
            catch (Exception ex)
            {
                // Catches everything else, so any failure during lookup or transfer ends as 500
                // with the exception message.
                SetResponseErrorMessage(ex.Message);
            }
        }
    } 
}
