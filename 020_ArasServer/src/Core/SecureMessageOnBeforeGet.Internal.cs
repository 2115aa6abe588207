/*
 * Before a get on secure messages, hands the incoming request to
 * SSVCManager.SecureMessageOnBeforeGet and leaves outDom untouched.
 */
using System.Xml;

namespace Aras.Server.Core
{
    internal class SecureMessageOnBeforeGet : CCProxy, IInternalMethod
    {
        internal SecureMessageOnBeforeGet(CallContext callContext) : base(callContext) { }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var ssvcManager = new SSVC.SSVCManager(CCO);
            ssvcManager.SecureMessageOnBeforeGet(inDom);
        }
    }
}
