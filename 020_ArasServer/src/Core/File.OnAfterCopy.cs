/*
 * After a copy, walks every copy result and handles each one whose item type name is File. For
 * each such result it creates a locator to the same fixed container id used when a File is added.
 */
using System.Xml;
using Aras.Server.Core.Files;


namespace Aras.Server.Core
{
	internal class FileOnAfterCopy : CCProxy, IInternalMethod
	{
		internal FileOnAfterCopy(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			var args = (OnAfterCopyEventArgs)eventData;
			var copyResults = args.CopyResults;
			foreach (var resultKey in copyResults.Keys)
			{
				if (copyResults[resultKey].ItemTypeName == "File")
				{
					var idOfAddedFile = resultKey;
					// The locator gets the result's NewId; the dictionary key itself is not
					// passed.
					CommonFileMethods.CreateFileContainerLocatorToSystemFileContainer(CCO.Cache, CCO.AddItem, "264BF59008574F2FA38AF306AF7889CE", copyResults[idOfAddedFile].NewId);
				}
			}
		}

		#endregion
	}
}
