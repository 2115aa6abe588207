/*
 * Serves a Firefox extension package. Each request reads the .xpi file from the cbin/ff folder
 * next to the handler's parent directory, sends its bytes as an x-xpinstall download and then ends
 * the response.
 */
using System.Web;
using System.IO;

namespace Aras.Client.HttpHandlers
{
    public class FirefoxExtension : IHttpHandler
    {
        #region IHttpHandler Members

        public bool IsReusable
        {
            get { return true; }
        }

        public void ProcessRequest(HttpContext context)
        {
            var response = context.Response;

            var firefoxExtensionPath = context.Server.MapPath("../cbin/ff/arasExtension.xpi");
            var extensionBytes = File.ReadAllBytes(firefoxExtensionPath);
            response.ContentType = "application/x-xpinstall";
            response.BinaryWrite(extensionBytes);
            response.End();
        }
       
        #endregion
    }
}
