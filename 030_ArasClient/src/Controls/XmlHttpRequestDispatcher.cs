/*
 * Chooses the real request object at open time from the XmlHttpRequestSendType in varAsync, then
 * forwards every call to it.
 */
using System;
using MSXML2;

namespace Aras.Client.Controls
{
    internal class XmlHttpRequestDispatcher : XmlHttpRequest
    {
        internal XmlHttpRequestDispatcher()
            : base(null)
        { }

        public override void open(string bstrMethod, string bstrUrl, object varAsync, object bstrUser, object bstrPassword)
        {
            // Unboxing cast: varAsync must hold a send type or its underlying integer. A boxed
            // bool or a null throws here.
            XmlHttpRequestSendType var_async_type = (XmlHttpRequestSendType)varAsync;

            IXMLHTTPRequest actual_object = null;
            try
            {
                bool async;
                switch (var_async_type)
                {
                    case XmlHttpRequestSendType.Async:
                        async = true;
                        actual_object = new DefaultXmlHttpRequest();
                        break;
                    case XmlHttpRequestSendType.Sync:
                        async = false;
                        actual_object = new DefaultXmlHttpRequest();
                        break;
                    case XmlHttpRequestSendType.ImaginarySync:
                        async = true;
                        // The emulated sync case passes async as true, but ProxySyncXmlHttpRequest
                        // ignores that flag and blocks while pumping messages.
                        actual_object = new ProxySyncXmlHttpRequest();
                        break;
                    default:
                        throw new ArgumentException("varAsync should be integer 1, 2 or 3", "varAsync");
                }

                this.WrappedObject = actual_object;
                // After the handover the local is cleared, so the finally disposes the new object
                // only when the handover was not reached. A failing base.open leaves the object
                // wrapped.
                actual_object = null;

                base.open(bstrMethod, bstrUrl, async, bstrUser, bstrPassword);
            }
            finally
            {
                if (actual_object != null)
                {
                    ((IDisposable)actual_object).Dispose();
                }
            }
        }
    }
}
