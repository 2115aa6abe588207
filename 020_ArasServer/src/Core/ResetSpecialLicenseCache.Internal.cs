using Aras.Server.SSVC;
using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// Drops the cached licence results of the secure social feature, so the next call consumes
    /// the licence again (after a feature licence is imported or removed).
    /// </summary>
    internal class ResetSpecialLicenseCache : CCProxy, IInternalMethod
    {
        internal ResetSpecialLicenseCache(CallContext callContext) : base(callContext) { }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            SSVCManager.ResetLicenseCache();
            XML.SetResultInternal(outDom, "OK");
        }
    }
}
