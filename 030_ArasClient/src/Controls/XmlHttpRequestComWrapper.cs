/*
 * COM-visible XmlHttpRequest that wraps another one and normalizes the arguments COM callers pass
 * to open before forwarding them.
 */
using System;
using MSXML2;
using Aras.Client.Controls.ImageLoader;

namespace Aras.Client.Controls
{
    [System.Runtime.InteropServices.Guid("88AA6950-A58E-4d44-AB72-677F27E4D154")]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class XmlHttpRequestComWrapper : XmlHttpRequest, IXmlHttpRequestComIncoming
    {
        internal XmlHttpRequestComWrapper(XmlHttpRequest xmlhttp)
            : base(xmlhttp)
        { }

        public override void open(string bstrMethod, string bstrUrl, object varAsync, [System.Runtime.InteropServices.Optional] object bstrUser, [System.Runtime.InteropServices.Optional] object bstrPassword)
        {
            // A bool async flag becomes XmlHttpRequestSendType.Async or
            // XmlHttpRequestSendType.Sync. A value of any other type, such as a send type, passes
            // through unchanged.
            if (varAsync is bool)
            {
                bool async_param = (bool)varAsync;
                if (async_param)
                { varAsync = XmlHttpRequestSendType.Async; }
                else
                { varAsync = XmlHttpRequestSendType.Sync; }
            }

            // COM callers that omit the optional credentials pass System.Reflection.Missing, and
            // it is turned into null here.
            if (bstrUser is System.Reflection.Missing)
            { bstrUser = null;}
            if (bstrPassword is System.Reflection.Missing)
            {bstrPassword = null;}

            base.open(bstrMethod, bstrUrl, varAsync, bstrUser, bstrPassword);
        }
    }
}
