/*
 * After a File is added, takes the new file's id from the request item and creates a locator tying
 * it to the fixed container id below, through CommonFileMethods.
 */
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	internal class FileOnAfterAdd : CCProxy, IInternalMethod
	{
		internal FileOnAfterAdd(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			var itemToAdd = CCO.XML.GetNotNullRequestItem(inDom);
			var idOfAddedFile = CCO.XML.GetNotEmptyId(itemToAdd);
			CommonFileMethods.CreateFileContainerLocatorToSystemFileContainer(CCO.Cache, CCO.AddItem, "264BF59008574F2FA38AF306AF7889CE", idOfAddedFile);
		}

		#endregion
	}
}
