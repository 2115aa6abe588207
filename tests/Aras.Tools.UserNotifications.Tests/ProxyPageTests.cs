/*
 * Runs the notifications proxy page in a PageHost application built once in a temporary folder.
 * Each test posts a GetNotifications SOAP request to it, while a LocalServer on its own port
 * answers the calls the page makes. Run records each call's path, soapaction and body in seen. It
 * answers through the test's lambda, which decides by soapaction, body and session cookie. The
 * tests check the order of the calls, how the answers are merged, which fault is passed on and
 * that other actions are not forwarded.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Tests.Shared;
using Xunit;

namespace Aras.Tools.UserNotifications.Tests
{
    /// <summary>
    /// The notifications proxy page, run in an ASP.NET application of its own, against a listener
    /// that stands in for the server's UserNotifications/Auth/NotificationServer.aspx.
    /// </summary>
    public class ProxyPageTests
    {
        private const string Page = "UserNotifications/ProxyPageHandler.aspx";
        private const string Envelope = "<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body>{0}</SOAP-ENV:Body></SOAP-ENV:Envelope>";
        /// <summary>
        /// Name and value pairs as PageHost expects. The value at index 1 is the soapaction, which
        /// OtherSoapActionsAreNotProxied replaces.
        /// </summary>
        private static readonly string[] Headers = { "soapaction", "GetNotifications", "authuser", "admin", "authpassword", "pw", "database", "db", "locale", "en", "timezone_name", "UTC" };
        /// <summary>
        /// The CurrentUserID and DateTime parameters are what the page turns into its calls; the
        /// DateTime shows up again in the expiration_date condition checked below.
        /// </summary>
        private static readonly string Request = string.Format(Envelope, "<GetNotifications><Parameters><CurrentUserID>U1</CurrentUserID><DateTime>2024-05-01T10:00:00</DateTime></Parameters></GetNotifications>");
        /// <summary>
        /// Lazy builds the folder, copies the assemblies and creates the domain on first use, so
        /// all tests share one host.
        /// </summary>
        private static readonly Lazy<PageHost> Host = new Lazy<PageHost>(CreateHost);

        private static PageHost CreateHost()
        {
            // A fresh folder name per run keeps copies from earlier runs out of the way, since
            // File.Copy without overwrite throws on an existing file.
            string app = Path.Combine(Path.GetTempPath(), "notifications-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(app, "bin"));
            Directory.CreateDirectory(Path.Combine(app, "UserNotifications"));
            // customErrors Off lets the page's error details reach the response instead of a
            // generic error page.
            File.WriteAllText(Path.Combine(app, "web.config"), "<configuration><system.web><customErrors mode='Off'/></system.web></configuration>");
            // The page file only names Aras.Tools.ProxyPageHandler as its base class, and the
            // handler's code comes from the assemblies copied into bin next.
            File.WriteAllText(Path.Combine(app, Page), "<%@ Page Language=\"C#\" Inherits=\"Aras.Tools.ProxyPageHandler\" %>");
            foreach (string dll in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "Aras.*.dll"))
                File.Copy(dll, Path.Combine(app, "bin", Path.GetFileName(dll)));
            return PageHost.Create(app);
        }

        /// <summary>Answers each request to the notification server with answer(soapaction, body, cookie).</summary>
        private static string Run(string[] headers, Func<string, string, string, string> answer, List<string> seen)
        {
            using (var server = new LocalServer(context =>
            {
                // The body is decoded as UTF-16 (Encoding.Unicode) before it is recorded and
                // passed to answer.
                string body = new StreamReader(context.Request.InputStream, Encoding.Unicode).ReadToEnd();
                string action = context.Request.Headers["soapaction"];
                // seen is locked because the listener's handler and the test both touch it.
                lock (seen) seen.Add(context.Request.Url.AbsolutePath + " " + action + " " + body);
                // Only a ValidateUser answer sets the session cookie srv42. The first test's
                // lambda answers later calls with a fault unless they send it back.
                if (action == "ValidateUser") context.Response.AppendHeader("Set-Cookie", "ASP.NET_SessionId=srv42; path=/");
                byte[] bytes = Encoding.UTF8.GetBytes(answer(action, body, context.Request.Headers["Cookie"]));
                context.Response.ContentType = "text/xml";
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            }))
            {
                // The listener lives only for this one Post. It is disposed after the page
                // finishes or the 30-second wait ends.
                return Host.Value.Post(Page, server.Port, headers, Request);
            }
        }

        private static string Result(string items) { return string.Format(Envelope, "<Result>" + items + "</Result>"); }
        /// <summary>
        /// Both wrap their content in the same SOAP envelope, and Fault always uses faultcode 0
        /// with the given text.
        /// </summary>
        private static string Fault(string text) { return string.Format(Envelope, "<SOAP-ENV:Fault><faultcode>0</faultcode><faultstring>" + text + "</faultstring></SOAP-ENV:Fault>"); }

        [Fact]
        public void GetNotificationsLogsInThenCombinesTheMessageAndUpdateAnswers()
        {
            var seen = new List<string>();
            string output = Run(Headers, (action, body, cookie) =>
                action == "ValidateUser" ? Result("<id>U1</id>")
                : cookie != "ASP.NET_SessionId=srv42" ? Fault("no session")
                : body.Contains("GetUpdateInfo") ? Result("<Item type='Message' id='UpdateInfoMessage'/>")
                : Result("<Item type='Message' id='m1'/><Item type='Message' id='m2'/>"), seen);

            // Exactly three calls are made: ValidateUser at the notification server path first,
            // then an ApplyAML, and one more. The calls are told apart by GetUpdateInfo in the
            // body.
            Assert.Equal(3, seen.Count);
            Assert.StartsWith("/Server/UserNotifications/Auth/NotificationServer.aspx ValidateUser ", seen[0]);
            Assert.Contains("ApplyAML", seen[1]);
            // The request's DateTime reaches one of the calls as a gt condition on
            // expiration_date.
            Assert.Contains("<expiration_date condition=\"gt\">2024-05-01T10:00:00</expiration_date>", string.Join("", seen));
            // The message items m1 and m2 come first and the update item last, all in one Result.
            // Quotes are normalized before comparing.
            Assert.Contains("<SOAP-ENV:Body><Result><Item type=\"Message\" id=\"m1\" /><Item type=\"Message\" id=\"m2\" /><Item type=\"Message\" id=\"UpdateInfoMessage\" /></Result>", output.Replace("'", "\""));
        }

        [Fact]
        public void AFaultAddsNothingAndOnlyFaultsAnswerTheFirstFault()
        {
            var seen = new List<string>();
            string output = Run(Headers, (action, body, cookie) =>
                action == "ValidateUser" ? Result("<id>U1</id>")
                : body.Contains("GetUpdateInfo") ? Result("<Item type='Message' id='UpdateInfoMessage'/>")
                : Fault("No items of type Message found"), seen);
            // The message call faults but the update call succeeds. The output holds only
            // UpdateInfoMessage, and the fault is dropped entirely.
            Assert.Contains("<Result><Item type=\"Message\" id=\"UpdateInfoMessage\" /></Result>", output.Replace("'", "\""));
            Assert.DoesNotContain("Fault", output);

            output = Run(Headers, (action, body, cookie) =>
                action == "ValidateUser" ? Result("<id>U1</id>") : Fault(body.Contains("GetUpdateInfo") ? "second" : "first"), seen);
            // When both calls fault, only the first fault's text is answered and the second is
            // dropped.
            Assert.Contains("<faultstring>first</faultstring>", output);
            Assert.DoesNotContain("second", output);
        }

        [Fact]
        public void OtherSoapActionsAreNotProxied()
        {
            var seen = new List<string>();
            var headers = (string[])Headers.Clone();
            // Index 1 is the soapaction value. With ApplyAML, the page answers an empty body and
            // sends the listener nothing, so seen stays empty.
            headers[1] = "ApplyAML";
            Assert.Equal("", Run(headers, (action, body, cookie) => Result(""), seen));
            Assert.Empty(seen);
        }
    }
}
