using System;
using System.Reflection;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class XmlHttpRequestTests
    {
        /// <summary>
        /// open picks the request class from the send type: a script's true or false takes the
        /// default request, 2 the one that runs synchronously on a worker thread.
        /// </summary>
        [Fact]
        public void OpenPicksTheRequestClassFromTheSendType()
        {
            FieldInfo wrapped = typeof(XmlHttpRequest).GetField("wrapped_object", BindingFlags.NonPublic | BindingFlags.Instance);
            IXmlHttpRequestComIncoming request = new Utils().CreateXmlHttpRequestManager().CreateRequest();
            request.open("GET", Site.Url("/"), true, Type.Missing, Type.Missing);
            Assert.Equal("DefaultXmlHttpRequest", wrapped.GetValue(wrapped.GetValue(request)).GetType().Name);
            request.open("GET", Site.Url("/"), 2, Type.Missing, Type.Missing);
            Assert.Equal("ProxySyncXmlHttpRequest", wrapped.GetValue(wrapped.GetValue(request)).GetType().Name);
        }
    }
}
