/*
 * Before a get on secure message markup, makes sure a license is consumed for the current
 * database, then lets SSVCManager adjust the incoming request in place; the license step comes
 * first.
 */
using System.Web;
using System.Xml;
using Aras.Server.SSVC;

namespace Aras.Server.Core
{
    internal class SecureMessageMarkupOnBeforeGet : CCProxy, IInternalMethod
    {
        internal SecureMessageMarkupOnBeforeGet(CallContext callContext) : base(callContext) { }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            SSVCManager.EnsureConsumeLicense(CCO.DB.DatabaseName);
            SSVCManager.SecureMessageMarkupOnBeforeGet(inDom);
        }
    }
}
