/*
 * Tests CheckUpdateHelperComWrapper's Begin/End pairs the way a page calls them. Each call gets a
 * script-like callback object, and the test waits on it for the asynchronous result before passing
 * that result to the End method. One test sends a check to the update service. The others ask
 * whether a check is due, first from a started server and then from a local server whose SOAP
 * answer the test controls.
 */
using System;
using System.Globalization;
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
            /// <summary>
            /// The event is set once and never reset, so each call needs a new ScriptFunction, as
            /// isNeeded makes below.
            /// </summary>
            private readonly ManualResetEvent called = new ManualResetEvent(false);
            private IAsyncResult result;

            /// <summary>
            /// The helper calls back with this signature, the this-object and then the asynchronous
            /// result.
            /// </summary>
            public void call(object thisObject, object ar)
            {
                result = (IAsyncResult)ar;
                called.Set();
            }

            internal IAsyncResult Result()
            {
                // A callback that does not come within 30 seconds fails the test instead of
                // hanging it.
                Assert.True(called.WaitOne(30000));
                return result;
            }
        }

        private static CheckUpdateHelperComWrapper Helper()
        {
            CheckUpdateHelperComWrapper helper = new CheckUpdateHelperComWrapper();
            helper.Initialize(ClientUrl, "update check test");
            // The info, key and iv only need to be valid base 64 so that the update service's
            // check passes and it answers with its fault.
            helper.InnovatorInfo = Convert.ToBase64String(Encoding.UTF8.GetBytes("<CheckUpdateInfo/>"));
            helper.InnovatorUpdateInfoKey = Convert.ToBase64String(new byte[32]);
            helper.InnovatorUpdateInfoIV = Convert.ToBase64String(new byte[16]);
            helper.InnovatorCoreVersion = "11.0.0.1";
            return helper;
        }

        [Fact]
        public void TheUpdateServicesRefusalReachesThePageAsACheckThatFails()
        {
            using (CheckUpdateHelperComWrapper helper = Helper())
            {
                ScriptFunction callback = new ScriptFunction();
                helper.BeginCheckNewUpdates(helper.InnovatorInfo, helper.InnovatorUpdateInfoKey, helper.InnovatorUpdateInfoIV, callback, "state");
                IAsyncResult ar = callback.Result();
                // The state given to Begin comes back as the result's AsyncState.
                Assert.Equal("state", ar.AsyncState);
                // The connector turns the service's fault into no update information, which the
                // end call has no content to read from.
                Assert.Throws<NullReferenceException>(() => helper.EndCheckNewUpdates(ar));
            }
        }

        [Fact]
        public void TheStartedServerRefusesWithoutALicenceSoACheckIsDue()
        {
            using (CheckUpdateHelperComWrapper helper = Helper())
            {
                helper.SetInnovatorServerConnection(IomFactory.CreateHttpServerConnection(ServerUrl, "db", "admin", "pwd"));
                ScriptFunction callback = new ScriptFunction();
                helper.BeginIsNeedCheckUpdates(callback, null);
                // The test expects this server to answer in a way that makes a check due.
                Assert.True(helper.EndIsNeedCheckUpdates(callback.Result()));
            }
        }

        private static string Envelope(string body)
        {
            // Wraps a body in a SOAP 1.1 envelope so the helper can read the local server's
            // answer.
            return "<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body>" + body + "</SOAP-ENV:Body></SOAP-ENV:Envelope>";
        }

        [Fact]
        public void ACheckIsDueOnceTheServersIntervalHasPassed()
        {
            // Three hours since the latest update passes an interval of 2 but not one of 24. That
            // fits an interval counted in hours.
            DateTime latest = DateTime.UtcNow.AddHours(-3);
            string interval = "2";
            using (LocalServer server = new LocalServer(context =>
            {
                // The answer is built on each request from the captured variables, so changing
                // interval below changes the next reply. The invariant culture writes the time as
                // month/day/year.
                string answer = "<Result><Update available='false'><LatestUpdateTime>" + latest.ToString(CultureInfo.InvariantCulture)
                    + "</LatestUpdateTime><Interval>" + interval + "</Interval></Update></Result>";
                byte[] bytes = Encoding.UTF8.GetBytes(Envelope(answer));
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            }))
            using (CheckUpdateHelperComWrapper helper = Helper())
            {
                helper.SetInnovatorServerConnection(IomFactory.CreateHttpServerConnection(server.BaseUrl + "InnovatorServer.aspx", "db", "admin", "pwd"));
                // Each call makes a fresh callback because a used ScriptFunction's event stays
                // set.
                Func<bool> isNeeded = () =>
                {
                    ScriptFunction callback = new ScriptFunction();
                    helper.BeginIsNeedCheckUpdates(callback, null);
                    return helper.EndIsNeedCheckUpdates(callback.Result());
                };
                Assert.True(isNeeded());
                interval = "24";
                Assert.False(isNeeded());
            }
        }
    }
}
