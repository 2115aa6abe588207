/*
 * Binds the XmlHttpRequest forwarding base to a new MSXML XMLHTTP60Class object.
 */
using MSXML2;

namespace Aras.Client.Controls
{
    internal class DefaultXmlHttpRequest : XmlHttpRequest
    {
        public DefaultXmlHttpRequest() : base(new XMLHTTP60Class()) { }
    }
}
