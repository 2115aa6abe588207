/*
 * Script-callable ASMX web service with three calls: storing update information in the version
 * file, and building the XML views used by the image browser. Each call constructs its helper
 * objects afresh for the given path and returns their result.
 */
using System.Diagnostics.CodeAnalysis;
using System.Web.Script.Services;
using System.Web.Services;
using System.Xml;
using Aras.Client.Core.ImageBrowser;
using Aras.Common.Service;

namespace Aras.Client.Core
{
    [WebService(Namespace = "http://www.aras.com/Notifications")]
    [ScriptService]
    public class InnovatorClientService
    {
        [WebMethod]
        public StatusCode StoreToVersionFile(UpdateInfo updateInfo, string serverVersion)
        {            
            // System.Version throws for a null string or for one without at least major and minor
            // parts, such as "12", before the version file is touched.
            return VersionConfig.StoreToVersionFile(updateInfo, new System.Version(serverVersion));            
        }

        [WebMethod]
        [ScriptMethod(ResponseFormat = ResponseFormat.Xml)]
        [SuppressMessage("Microsoft.Design", "CA1059")]
        public XmlNode GetXmlForImageBrowserDirectoryViewer(string path)
        {
            return new DirectoryViewer(path).GetView();
        }

        [WebMethod]
        [ScriptMethod(ResponseFormat = ResponseFormat.Xml)]
        public ImageBrowserViewData GetDataForImageViewer(string path)
        {
            // The folder is rendered twice in different modes.
            var viewerIcons = new DirectoryFilesViewer(path, ViewMode.Icons);
            var viewerDetails = new DirectoryFilesViewer(path, ViewMode.Details);
            // The details view becomes the grid XML. From the icons view only the inner markup of
            // its root element is kept, without the root tag, as the body HTML.
            return new ImageBrowserViewData(viewerDetails.GetView(), viewerIcons.GetView().DocumentElement.InnerXml);
        }
    }
}
