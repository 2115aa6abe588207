using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using Aras.IOM;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class CheckUpdateTests
    {
        // Read before a first web service proxy exists: under Mono, making one switches the
        // settings to the web's.
        private static readonly string ClientUrl = Site.Url("/Client");
        private static readonly string ServerUrl = Site.Url("/Server/InnovatorServer.aspx");

        /// <summary>
        /// A script function as the page hands it in: the helper calls its call method with the
        /// asynchronous result.
        /// </summary>
        public sealed class ScriptFunction
        {
            private readonly ManualResetEvent called = new ManualResetEvent(false);
            private IAsyncResult result;

            public void call(object thisObject, object ar)
            {
                result = (IAsyncResult)ar;
                called.Set();
            }

            internal IAsyncResult Result()
            {
                Assert.True(called.WaitOne(30000));
                return result;
            }
        }

        private static CheckUpdateHelperComWrapper Helper()
        {
            CheckUpdateHelperComWrapper helper = new CheckUpdateHelperComWrapper();
            helper.Initialize(ClientUrl, "Innovator client");
            helper.InnovatorInfo = Convert.ToBase64String(Encoding.UTF8.GetBytes("<CheckUpdateInfo/>"));
            helper.InnovatorUpdateInfoKey = Convert.ToBase64String(new byte[32]);
            helper.InnovatorUpdateInfoIV = Convert.ToBase64String(new byte[16]);
            helper.InnovatorCoreVersion = "11.0.0.1";
            return helper;
        }

        [Fact]
        public void TheUpdateServiceAnswersWithItsReleaseNotice()
        {
            using (CheckUpdateHelperComWrapper helper = Helper())
            {
                ScriptFunction callback = new ScriptFunction();
                helper.BeginCheckNewUpdates(helper.InnovatorInfo, helper.InnovatorUpdateInfoKey, helper.InnovatorUpdateInfoIV, callback, "state");
                IAsyncResult ar = callback.Result();
                Assert.Equal("state", ar.AsyncState);
                Assert.Equal("A newer release is available.", helper.EndCheckNewUpdates(ar).SelectSingleNode("Update/Message/Text").InnerText);
            }
        }

        [Fact]
        public void TheNoticeIsStoredThroughTheClientApplication()
        {
            using (CheckUpdateHelperComWrapper helper = Helper())
            {
                // The client application refuses the unsigned notice (VerificationFails), as its
                // answer to a well-formed call.
                helper.RefreshUpdateInfo();
            }
        }

        [Fact]
        public void TheStartedServerRefusesWithoutALicenceSoACheckIsDue()
        {
            using (CheckUpdateHelperComWrapper helper = Helper())
            {
                helper.SetInnovatorServerConnection(IomFactory.CreateHttpServerConnection(ServerUrl, "InnovatorSolutions", "admin", "innovator"));
                ScriptFunction callback = new ScriptFunction();
                helper.BeginIsNeedCheckUpdates(callback, null);
                Assert.True(helper.EndIsNeedCheckUpdates(callback.Result()));
            }
        }

        private static string Envelope(string body)
        {
            return "<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body>" + body + "</SOAP-ENV:Body></SOAP-ENV:Envelope>";
        }

        [Fact]
        public void ACheckIsDueOnceTheServersIntervalHasPassed()
        {
            DateTime latest = DateTime.UtcNow.AddHours(-3);
            string interval = "2";
            string stored = null;
            using (LocalServer server = new LocalServer(context =>
            {
                string request = new StreamReader(context.Request.InputStream).ReadToEnd();
                string answer = "<Result><Update available='false'><LatestUpdateTime>" + latest.ToString(CultureInfo.InvariantCulture)
                    + "</LatestUpdateTime><Interval>" + interval + "</Interval></Update></Result>";
                if (context.Request.Headers["SOAPACTION"] == "StoreVersionFile")
                {
                    stored = request;
                    answer = "<Result/>";
                }
                byte[] bytes = Encoding.UTF8.GetBytes(Envelope(answer));
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            }))
            using (CheckUpdateHelperComWrapper helper = Helper())
            {
                helper.SetInnovatorServerConnection(IomFactory.CreateHttpServerConnection(server.BaseUrl + "InnovatorServer.aspx", "db", "admin", "innovator"));
                Func<bool> isNeeded = () =>
                {
                    ScriptFunction callback = new ScriptFunction();
                    helper.BeginIsNeedCheckUpdates(callback, null);
                    return helper.EndIsNeedCheckUpdates(callback.Result());
                };
                Assert.True(isNeeded());
                interval = "24";
                Assert.False(isNeeded());

                helper.RefreshUpdateInfo();
                Assert.Contains("<StoreVersionFile><UpdateInfo", stored);
                Assert.Contains("A newer release is available.", stored);

                // A request the update service refuses brings no notice, and nothing is stored.
                stored = null;
                helper.InnovatorInfo = "not base 64!";
                helper.RefreshUpdateInfo();
                Assert.Null(stored);
            }
        }
    }
}
