/*
 * Posts a SOAP GetNotifications envelope to the user notifications proxy page through Site.Send.
 * The server holds no licence key, so the test expects an HTTP 200 whose body carries the server's
 * licence refusal as a CDATA faultstring.
 */
using System.Net;
using Tests.Shared;
using Xunit;

namespace Aras.Tools.UserNotifications.Tests
{
    /// <summary>The proxy page as the started server application serves it, before its own NotificationServer.aspx.</summary>
    public class ServedProxyPageTests
    {
        [Fact]
        public void GetNotificationsAnswersTheServersLicenceRefusal()
        {
            // The user, password, database, locale and time zone travel as request headers, not
            // inside the envelope.
            var headers = new WebHeaderCollection
            {
                { "soapaction", "GetNotifications" }, { "authuser", "admin" }, { "authpassword", "5eb65d433a752f20d1da4eb86c784c8a" },
                { "database", "Main" }, { "locale", "en" }, { "timezone_name", "UTC" }
            };
            var r = Site.Send("/Server/UserNotifications/ProxyPageHandler.aspx", "<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body>"
                + "<GetNotifications><Parameters><CurrentUserID>U1</CurrentUserID><DateTime>2024-05-01T10:00:00</DateTime></Parameters></GetNotifications>"
                + "</SOAP-ENV:Body></SOAP-ENV:Envelope>", headers: headers);
            // A refusal still comes back as 200 with the fault in the body, so the status alone
            // does not tell success from failure.
            Assert.Equal(200, r.Status);
            Assert.Contains("<faultstring><![CDATA[The Database is not available:Missing lic_key directive in the control file.]]></faultstring>", r.Body);
        }
    }
}
