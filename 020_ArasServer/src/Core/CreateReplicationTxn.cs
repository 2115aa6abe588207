using System;
using System.Web;
using System.Xml;
using System.Diagnostics.CodeAnalysis;
using Aras.Server.Core;
using Aras.Server.Replication;

namespace Aras.Server.Core {
/// <summary>
/// Hands the request to the replication RequestProcessor, which builds the transaction.
/// </summary>
internal class CreateReplicationTxn : CCProxy, IInternalMethod
{
    internal CreateReplicationTxn(CallContext callContext): base(callContext)
    {
    }
    void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, Object eventData)
    {
        IInternalMethod_Main(inDom, outDom, eventData);
    }

    [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
    void IInternalMethod_Main(XmlDocument inDom
    , XmlDocument outDom
    , Object eventData)
    {
        // attempt to make it work even if it was called not in an action trigger, but directly.
        this.CallContext.XML.MakeResponseMessage(outDom, "Ok");
        // outDom is set to "Ok" first so a caller outside an action trigger still gets a valid
        // response; any response the processor writes replaces it.
        var requestProcessor = new RequestProcessor(this.CallContext);
        requestProcessor.Process(inDom);
    }
}
} // namespace
