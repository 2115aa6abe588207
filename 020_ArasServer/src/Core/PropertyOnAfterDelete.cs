using System.Xml;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	/// <summary>
	/// After a Property is deleted: an ItemType left with no File property leaves
	/// FileContainerItems.
	/// </summary>
	internal class PropertyOnAfterDelete : CCProxy, IInternalMethod
	{
		internal PropertyOnAfterDelete(CallContext callContext) : base(callContext) { }

		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			// Set on the request by PropertyOnBeforeDelete.
			string sourceId = XML.GetNodeElement(CCO.XML.GetNotNullRequestItem(inDom), "source_id");
			if (!string.IsNullOrEmpty(sourceId))
			{
				CommonFileMethods.RemoveItemTypeFromFileContainerItemsIfNeeded(CCO, sourceId);
			}
		}
	}
}
