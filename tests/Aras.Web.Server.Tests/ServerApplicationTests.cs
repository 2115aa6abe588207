/*
 * Sends requests through Site to the running server application and checks how its pages, handlers
 * and web services answer when the configuration names one database and no licence key. Most
 * checks end in the same refusal text, held in Refusal. FaultString pulls that text out of a SOAP
 * fault, and Login builds the headers that database-bound requests share. The last test waits for
 * a log the server writes in the background, then logs in through the IOM client connection.
 */
using System.Diagnostics;
using System.Net;
using System.Threading;
using System.Xml;
using Aras.IOM;
using Tests.Shared;
using Xunit;

namespace Aras.Web.Server.Tests
{
    /// <summary>
    /// The started server application (/Server): its pages, handlers and web services, with the
    /// configuration that web/Server holds (one database, Main, and no licence key).
    /// </summary>
    public class ServerApplicationTests
    {
        /// <summary>
        /// The exact text the server puts in its faults. Tests compare it whole with Equal, or look
        /// for it inside a longer message with Contains.
        /// </summary>
        private const string Refusal = "The Database is not available:Missing lic_key directive in the control file.";

        private static WebHeaderCollection Login(string database)
        {
            // Credentials go as headers, and the password is sent as ScalcMD5 of the plain text
            // rather than the text itself.
            return new WebHeaderCollection
            {
                { "DATABASE", database }, { "AUTHUSER", "admin" }, { "AUTHPASSWORD", Innovator.ScalcMD5("secret") }
            };
        }

        private static XmlDocument Xml(string text)
        {
            var doc = new XmlDocument();
            doc.LoadXml(text);
            return doc;
        }

        private static string FaultString(string body)
        {
            // local-name() matches the Fault element whatever prefix the envelope gives it, while
            // faultstring is matched unqualified. A body without a fault makes this throw on null.
            return Xml(body).SelectSingleNode("//*[local-name()='Fault']/faultstring").InnerText;
        }

        [Fact]
        public void DbListAnswersTheConfiguredDatabases()
        {
            var r = Site.Send("/Server/DbList.aspx");
            Assert.Equal(200, r.Status);
            Assert.StartsWith("text/xml", r.Headers["Content-Type"]);
            // The whole body is compared, so any change in whitespace or attribute quoting fails
            // the test.
            Assert.Equal("<DBList><DB id=\"Main\" /></DBList>", r.Body);
        }

        [Fact]
        public void ServerInfoReportsTheMissingLicenceKey()
        {
            var r = Site.Send("/Server/ServerInfo.aspx");
            Assert.Equal(200, r.Status);
            var license = (XmlElement)Xml(r.Body).SelectSingleNode("/ServerInfo/licensing/license");
            Assert.Equal("True", license.GetAttribute("init_failed"));
            Assert.Equal("Missing lic_key directive in the control file.", license.GetAttribute("fail_reason"));
            Assert.Equal("-9999", license.GetAttribute("count"));
        }

        [Fact]
        public void WinInetHelperAnswers401OnlyWhenAskedTo()
        {
            // Only the Return401 header decides the status; the same page without it must answer
            // 200.
            Assert.Equal(401, Site.Send("/Server/WinInetHelper.aspx", headers: new WebHeaderCollection { { "Return401", "1" } }).Status);
            Assert.Equal(200, Site.Send("/Server/WinInetHelper.aspx").Status);
        }

        [Fact]
        public void TheServerRefusesEveryDatabaseWithoutALicenceKey()
        {
            // Main is configured and Unknown is not, yet both get the identical refusal.
            foreach (string database in new[] { "Main", "Unknown" })
            {
                var headers = Login(database);
                headers.Add("SOAPACTION", "ApplyItem");
                var r = Site.Send("/Server/InnovatorServer.aspx", "<Item type='User' action='get'/>", headers: headers);
                Assert.Equal(200, r.Status);
                // The licence is checked before the database is looked up.
                Assert.Equal(Refusal, FaultString(r.Body));
            }
        }

        [Fact]
        public void TheGetFormTakesItsRequestFromTheQueryAndIsRefusedLikeThePost()
        {
            var headers = Login("Main");
            headers.Add("SOAPACTION", "ApplyItem");
            // Without a body, Send makes a GET, so the request AML rides URL-escaped in the
            // REQUESTDOM query parameter.
            var r = Site.Send("/Server/InnovatorServer.aspx?REQUESTDOM=" + System.Uri.EscapeDataString("<Item type='User' action='get'/>"), headers: headers);
            Assert.Equal(200, r.Status);
            Assert.Equal(Refusal, FaultString(r.Body));
        }

        [Fact]
        public void TheLicenceHandlerAnswersWithoutAddOns()
        {
            var r = Site.Send("/Server/LicenseHttpHandler.aspx", "<Item><name>BatchLoader</name></Item>");
            Assert.Equal(200, r.Status);
            // Only the Result element, found by local name, is compared, so any wrapper around it
            // is ignored.
            Assert.Equal("<Result><license><expires_on>2014-12-31</expires_on></license></Result>",
                Xml(r.Body).SelectSingleNode("//*[local-name()='Result']").OuterXml);
        }

        [Fact]
        public void TheDedicatedUserOfADocumentLibraryIsAskedOfTheServerAndRefused()
        {
            var headers = Login("Main");
            headers.Add("SP-Action", "GetDocumentLibraries");
            headers.Add("SP-Url", Site.Url("/DocumentLibrary"));
            headers.Add("SP-DocTypeName", "Document");
            var r = Site.Send("/Server/SharePoint/DedicatedUserHandler.aspx", headers: headers);
            // Unlike InnovatorServer.aspx, this handler reports the refusal with status 500, and
            // only the reason text is looked for in the body.
            Assert.Equal(500, r.Status);
            Assert.Contains("Missing lic_key directive in the control file.", r.Body);
        }

        [Fact]
        public void TheWebServicesDescribeThemselvesAndRefuseWithoutALicence()
        {
            // Each .asmx must serve a WSDL whose service element carries the service's own name.
            foreach (string service in new[] { "AuthenticationBroker", "ConflictDetectionWebService", "LicenseManagerWebService" })
            {
                var wsdl = Site.Send("/Server/" + service + ".asmx?WSDL");
                Assert.Equal(200, wsdl.Status);
                Assert.Contains("<wsdl:service name=\"" + service + "\">", wsdl.Body);
            }

            string Call(string service, string ns, string body)
            {
                var headers = Login("Main");
                headers.Add("SOAPAction", "\"" + ns + Xml(body).DocumentElement.LocalName + "\"");
                var r = Site.Send("/Server/" + service + ".asmx", "<soap:Envelope xmlns:soap='http://schemas.xmlsoap.org/soap/envelope/'><soap:Body>"
                    + body + "</soap:Body></soap:Envelope>", "text/xml; charset=utf-8", headers);
                // The ASMX services report faults with status 500, so every call through this
                // helper expects that status.
                Assert.Equal(500, r.Status);
                return FaultString(r.Body);
            }
            Assert.Contains(Refusal, Call("LicenseManagerWebService", "http://tempuri.org/",
                "<ConsumeLicense xmlns='http://tempuri.org/'><featureName>Aras.SecureSocial</featureName></ConsumeLicense>"));
            Assert.Contains(Refusal, Call("ConflictDetectionWebService", "http://www.vendor.example/",
                "<CheckForConflicts xmlns='http://www.vendor.example/'><configurationElement><Item type='Part'/></configurationElement><rules/></CheckForConflicts>"));
            // Without a database the broker finds no permissions to check the file against.
            Assert.Contains("Unknown exception on AuthenticationBroker", Call("AuthenticationBroker", "http://tempuri.org/",
                "<GetFileDownloadToken xmlns='http://tempuri.org/'><param><fileId>F1</fileId><dbName>Main</dbName></param></GetFileDownloadToken>"));
        }

        [Fact]
        public void TheReplicationAndConversionLoopsOfTheFirstSessionAreRefused()
        {
            // The first session starts the loops; replication logs the server's answer in the
            // application's temp folder.
            Site.Send("/Server/ServerInfo.aspx");
            // The log exists only after the replication loop has run, so the test polls every 500
            // ms for up to 30 seconds. If the log never appears, the last non-200 body is checked
            // and the Contains assert fails.
            var watch = Stopwatch.StartNew();
            var log = Site.Send("/Server/temp/error.replication.Main.log");
            while (log.Status != 200 && watch.ElapsedMilliseconds < 30000)
            {
                Thread.Sleep(500);
                log = Site.Send("/Server/temp/error.replication.Main.log");
            }
            Assert.Contains(Refusal, log.Body);

            // The conversion cycle's login (web.config: database Main, user vadmin).
            var cycle = IomFactory.CreateHttpServerConnection(Site.Url("/Server/InnovatorServer.aspx"), "Main", "vadmin", "vadmin");
            Item login = cycle.Login();
            // Login returns an error item rather than throwing, so the refusal is read with
            // getErrorString.
            Assert.True(login.isError());
            Assert.Equal(Refusal, login.getErrorString());
        }
    }
}
