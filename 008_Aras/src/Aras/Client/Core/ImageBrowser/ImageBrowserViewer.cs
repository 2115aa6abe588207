/*
 * Base of the image browser views. The constructor turns the requested path into a directory under
 * the application's physical root, subclasses build an XML data source from that directory, and
 * TransformData renders the data with an embedded XSLT stylesheet into a new XmlDocument that
 * GetView returns.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Web;
using System.Xml;
using System.Xml.Xsl;
using Aras.Net;

namespace Aras.Client.Core.ImageBrowser
{
    internal abstract class ImageBrowserViewer
    {
        protected DirectoryInfo queryDirInfo;
        protected string queryPath;

        public abstract XmlDocument GetView();
        protected abstract XmlDocument GetDataSource();

        protected ImageBrowserViewer(string path)
        {
            // Empty paths and any path containing ".." are replaced with "images". The result is
            // appended directly to PhysicalApplicationPath with no separator added.
            if (string.IsNullOrEmpty(path) || path.Contains(".."))
            {
                queryPath = "images";
            }
            else
            {
                queryPath = path;
            }
            queryDirInfo = new DirectoryInfo(HttpContext.Current.Request.PhysicalApplicationPath + queryPath);
        }

        protected static XmlDocument TransformData(XmlDocument data, string xsltResourceName, Dictionary<string, string> arguments)
        {
            XmlDocument htmlDoc = WindowsAuthenticationHelper.CreateXmlDocument();
            var stream = new MemoryStream();

            try
            {
                var xsltTransformer = new XslCompiledTransform();
                // The resource name must match an embedded resource of this assembly exactly;
                // otherwise the stream is null and Load throws.
                using (Stream xsltStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(xsltResourceName))
                {
                    XmlDocument xsltDoc = WindowsAuthenticationHelper.CreateXmlDocument();
                    xsltDoc.Load(xsltStream);
                    xsltTransformer.Load(xsltDoc);
                    var xsltParams = new XsltArgumentList();
                    if (arguments != null)
                    {
                        foreach (var arg in arguments)
                        {
                            // Parameters are added in the empty namespace, so the stylesheets must
                            // declare them as plain, unprefixed xsl:param names.
                            xsltParams.AddParam(arg.Key,"", arg.Value);
                        }
                    }

                    xsltTransformer.Transform(data, xsltParams, stream);
                }

                stream.Flush();
                // Rewinds the stream so Load reads the transform output from its start; the output
                // must be well-formed XML or Load throws.
                stream.Seek(0, SeekOrigin.Begin);

                htmlDoc.Load(stream);
            }
            finally
            {
                stream.Close();
            }

            return htmlDoc;

        }
    }
}
