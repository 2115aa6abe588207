/*
 * After container items are copied, groups the copy results by item type and passes each group's
 * new ids to FileContainerItemsOnAfterAdd.AddFileContainerLocators, one call per type. For
 * example, copying three items of two types makes two calls.
 */
using System.Linq;
using System.Xml;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	internal class FileContainerItemsOnAfterCopy : CCProxy, IInternalMethod
	{
		internal FileContainerItemsOnAfterCopy(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			var args = (OnAfterCopyEventArgs)eventData;
			var itemsGroupedByType = args.CopyResults.Values.GroupBy(item => item.ItemType);
			foreach (var group in itemsGroupedByType)
			{
				var itemType = group.Key;
				var copiedItemsIds = group.Select(item => item.NewId).ToArray();
				FileContainerItemsOnAfterAdd.AddFileContainerLocators(itemType, copiedItemsIds, CCO);
			}
		}

		#endregion
	}
}
