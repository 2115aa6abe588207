/*
 * Sends requests to the running Client site to check salted URLs, the include.aspx script and
 * stylesheet bundler, and the innovatorclient.asmx SOAP service. Salted paths carry an
 * X-salt=...-X segment that the site strips before serving, and their responses may be cached for
 * a year. The Soap helper posts one call and returns the raw envelope text for substring checks.
 */
using System;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Core.Tests
{
    /// <summary>Salted URLs, the script bundler and the client web service of the started Client application.</summary>
    public class ServiceTests
    {
        /// <summary>
        /// The salt segment sits between /Client/ and the rest of the path.
        /// </summary>
        private const string Salt = "/Client/X-salt=std_1.0.0.0-X/";

        [Fact]
        public void SaltedUrlIsRewrittenAndCachedForAYear()
        {
            var bundle = Site.Send(Salt + "javascript/include.aspx?classes=XmlDocument");
            Assert.Equal(200, bundle.Status);
            // Both 365 and 366 days in seconds are accepted.
            Assert.Matches("^public, max-age=(31536000|31622400)$", bundle.Headers["Cache-Control"]);
            // arasCacheControl=noCache overrides the year-long caching.
            Assert.Equal("no-cache", Site.Send(Salt + "javascript/include.aspx?classes=XmlDocument&arasCacheControl=noCache").Headers["Cache-Control"]);
            Assert.StartsWith("function BrowserInfo()", Site.Send(Salt + "javascript/BrowserInfo.js").Body);
        }

        [Fact]
        public void SaltWithDotsAndHyphensInTheRevisionIsRemoved()
        {
            // A revision with dots and hyphens is still removed.
            Assert.StartsWith("function BrowserInfo()", Site.Send("/Client/X-salt=2.1-beta_1.0.0.0-X/javascript/BrowserInfo.js").Body);
        }

        [Fact]
        public void SaltedLoginPageIsRedirectedToTheUnsaltedUrl()
        {
            var request = (HttpWebRequest)WebRequest.Create(Site.Url(Salt + "login.aspx"));
            // Redirects are not followed, so the 307 and its Location header can be read.
            request.AllowAutoRedirect = false;
            using (var response = (HttpWebResponse)request.GetResponse())
            {
                Assert.Equal(307, (int)response.StatusCode);
                Assert.Equal("/Client/login.aspx", response.Headers["Location"]);
            }
        }

        [Fact]
        public void IncludeBundlesAClassAfterItsDependencyOnce()
        {
            var r = Site.Send("/Client/javascript/include.aspx?classes=XmlDocument&files=BrowserInfo");
            Assert.Equal("text/javascript", r.Headers["Content-Type"]);
            int dependency = r.Body.IndexOf("/** BrowserInfo.js **/", StringComparison.Ordinal);
            Assert.True(dependency >= 0 && dependency < r.Body.IndexOf("/** XmlDocument.js **/", StringComparison.Ordinal));
            // The last 'function BrowserInfo()' must sit right after the first marker and one
            // newline, so the class appears once, directly under its header.
            Assert.Equal(dependency, r.Body.LastIndexOf("function BrowserInfo()", StringComparison.Ordinal) - "/** BrowserInfo.js **/".Length - Environment.NewLine.Length);

            var css = Site.Send("/Client/javascript/include.aspx?files=common");
            Assert.Equal("text/css", css.Headers["Content-Type"]);
            Assert.Contains("url(styles/../images/background.gif)", css.Body);   // relative to the bundle, not the stylesheet
        }

        /// <summary>
        /// Wraps one call in a SOAP 1.1 envelope in the Notifications namespace with a matching
        /// quoted SOAPAction header, and asserts 200 before returning the body.
        /// </summary>
        private static string Soap(string method, string parameters)
        {
            var body = "<?xml version='1.0' encoding='utf-8'?><soap:Envelope xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'><soap:Body>"
                + "<" + method + " xmlns='http://www.aras.com/Notifications'>" + parameters + "</" + method + "></soap:Body></soap:Envelope>";
            var headers = new WebHeaderCollection { { "SOAPAction", "\"http://www.aras.com/Notifications/" + method + "\"" } };
            var r = Site.Send("/Client/scripts/innovatorclient.asmx", body, "text/xml; charset=utf-8", headers);
            Assert.Equal(200, r.Status);
            return r.Body;
        }

        [Fact]
        public void UpdateInfoSignedWithAnotherKeyIsRefused()
        {
            const string content = "<Update><Message id='1'>New version</Message></Update>";
            string signature;
            // A fresh 2048-bit key signs the content with SHA-1, so the signature is valid but
            // made with a key the service cannot hold, and the service must answer
            // VerificationFails.
            using (var rsa = new RSACryptoServiceProvider(2048))
            using (var sha1 = new SHA1CryptoServiceProvider())
                signature = Convert.ToBase64String(rsa.SignData(Encoding.UTF8.GetBytes(content), sha1));
            // The content is XML-escaped so it travels as text inside the content element.
            var body = Soap("StoreToVersionFile", "<updateInfo><content>" + System.Security.SecurityElement.Escape(content) + "</content><signature>" + signature + "</signature></updateInfo><serverVersion>11.0.0.1</serverVersion>");
            Assert.Contains("<StoreToVersionFileResult>VerificationFails</StoreToVersionFileResult>", body);
        }

        [Fact]
        public void ImageBrowserListsFoldersAndImages()
        {
            var tree = Soap("GetXmlForImageBrowserDirectoryViewer", "<path>images</path>");
            // Images is listed with Icons beneath it, followed by a Customer entry whose path uses
            // backslashes.
            Assert.Contains("<item text=\"Images\" path=\"Images\"><item text=\"Icons\" path=\"Images/Icons\" /></item><item text=\"Customer\" path=\".\\customer\\images\" />", tree);

            var files = Soap("GetDataForImageViewer", "<path>images/Icons</path>");
            // Each row's id is the image path relative to the viewer page, and its first cells are
            // the file name and type.
            Assert.Contains("<tr id=\"../../images/Icons/Blank.gif\"><td>Blank.gif</td><td>GIF</td><td>43</td></tr>", files);
            Assert.Contains("<BodyHtml>&lt;img src=\"../../images/Icons/Blank.gif\"", files);
            Assert.DoesNotContain("Blank.png", files);
            // A path that climbs out of the application falls back to the images folder.
            Assert.Contains("Logo.svg", Soap("GetDataForImageViewer", "<path>../..</path>"));
        }
    }
}
