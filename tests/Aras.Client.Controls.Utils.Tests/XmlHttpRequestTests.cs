using System;
using System.IO;
using System.Text;
using System.Threading;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class XmlHttpRequestTests
    {
        /// <summary>
        /// Answers with the method, the X-Test header and the body it was sent.
        /// </summary>
        private static LocalServer EchoServer()
        {
            return new LocalServer(context =>
            {
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                byte[] answer = Encoding.UTF8.GetBytes("<echo method='" + context.Request.HttpMethod + "' test='" + context.Request.Headers["X-Test"] + "'>" + body + "</echo>");
                context.Response.ContentType = "text/xml; charset=utf-8";
                context.Response.AddHeader("X-Served", "yes");
                context.Response.OutputStream.Write(answer, 0, answer.Length);
            });
        }

        [Fact]
        public void ASyncRequestFromScriptGetsTheAnswer()
        {
            using (LocalServer server = EchoServer())
            {
                IXmlHttpRequestComIncoming request = new Utils().CreateXmlHttpRequestManager().CreateRequest();
                request.open("POST", server.BaseUrl + "echo", false, Type.Missing, Type.Missing);
                request.setRequestHeader("X-Test", "1");
                request.send("<a/>");
                Assert.Equal(200, request.status);
                Assert.Equal(4, request.readyState);
                Assert.Equal("<echo method='POST' test='1'><a/></echo>", request.responseText);
                Assert.Equal("yes", request.getResponseHeader("X-Served"));
                request.Dispose();
            }
        }

        [Fact]
        public void AnAsyncRequestCallsBackWhenDone()
        {
            using (LocalServer server = EchoServer())
            using (ManualResetEvent done = new ManualResetEvent(false))
            {
                IXmlHttpRequestComIncoming request = new Utils().CreateXmlHttpRequestManager().CreateRequest();
                request.open("GET", server.BaseUrl, true, Type.Missing, Type.Missing);
                request.onreadystatechange = new Action(() =>
                {
                    if (request.readyState == 4)
                    {
                        done.Set();
                    }
                });
                request.send(null);
                Assert.True(done.WaitOne(10000));
                Assert.Equal("<echo method='GET' test=''></echo>", request.responseText);
            }
        }

        [Fact]
        public void OnlyTheThreeSendTypesAreTaken()
        {
            IXmlHttpRequestComIncoming request = new Utils().CreateXmlHttpRequestManager().CreateRequest();
            Assert.Throws<ArgumentException>(() => request.open("GET", "http://127.0.0.1/", 7, null, null));
        }
    }
}
