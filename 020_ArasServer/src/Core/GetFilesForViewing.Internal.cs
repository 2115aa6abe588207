using Aras.Server.SSVC;
using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// Returns the files that the file selectors of the related items pick out; each related item
    /// carries the aggregation_data attribute that GetItemsForAggregation gave it.
    /// </summary>
    internal class GetFilesForViewing : CCProxy, IInternalMethod
    {
        internal GetFilesForViewing(CallContext callContext) : base(callContext) { }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var ssvcManager = new SSVCManager(CCO);
            var requestItem = CCO.XML.GetNotNullRequestItem(inDom);
            var result = ssvcManager.GetFilesForViewing(requestItem.SelectNodes("Relationships/Item"));

            outDom.RemoveAll();
            XML.ImportNode(result.DocumentElement, outDom, outDom);
        }
    }
}
