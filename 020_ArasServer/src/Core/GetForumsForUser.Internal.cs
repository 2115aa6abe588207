using Aras.Server.SSVC;
using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// Returns the active forums of the current user: bookmarks and the regular forums shared with
    /// the user's identities.
    /// </summary>
    internal class GetForumsForUser : CCProxy, IInternalMethod
    {
        internal GetForumsForUser(CallContext callContext) : base(callContext) { }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var ssvcManager = new SSVCManager(CCO);
            var result = ssvcManager.GetForumsForUser(CCO.Variables.GetUserID());

            outDom.RemoveAll();
            XML.ImportNode(result.DocumentElement, outDom, outDom);
        }
    }
}
