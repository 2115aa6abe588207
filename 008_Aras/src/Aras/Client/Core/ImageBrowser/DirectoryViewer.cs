/*
 * Produces the folder tree for the image browser. GetDataSource builds a root with two directory
 * entries, one for the queried directory and one for customer/images under the application's
 * physical path, and GetView renders it with the SubDirectoryTree stylesheet.
 */
using System.IO;
using System.Web;
using System.Xml;
using Aras.Net;

namespace Aras.Client.Core.ImageBrowser
{
    internal class DirectoryViewer : ImageBrowserViewer
    {
        private readonly DirectoryInfo customerDireInfo;

        public DirectoryViewer(string path) : base(path)
        {
            // Read from HttpContext.Current, so construction needs a live request.
            customerDireInfo = new DirectoryInfo(HttpContext.Current.Request.PhysicalApplicationPath + "customer/images");
        }

        public override XmlDocument GetView()
        {
            return TransformData(GetDataSource(), "ImageBrowser.SubDirectoryTree.xslt", null);
        }

        protected override XmlDocument GetDataSource()
        {
            var result = WindowsAuthenticationHelper.CreateXmlDocument();
            result.LoadXml("<root />");

            // The rootRelativePath set here becomes the prefix of every nested path; for example,
            // a subfolder "icons" becomes "Images/icons".
            XmlElement xImages = result.CreateElement("directory");
            xImages.SetAttribute("name", "Images");
            xImages.SetAttribute("rootRelativePath", "Images");
            result.DocumentElement.AppendChild(xImages);

            Utils.ReadDirectoryRecursive(queryDirInfo, xImages);

            XmlElement xCustomer = result.CreateElement("directory");
            xCustomer.SetAttribute("name", "Customer");
            xCustomer.SetAttribute("rootRelativePath", ".\\customer\\images");
            result.DocumentElement.AppendChild(xCustomer);

            // A missing directory leaves its entry empty, because ReadDirectoryRecursive returns
            // at once.
            Utils.ReadDirectoryRecursive(customerDireInfo, xCustomer);

            return result;
        }
    }
}
