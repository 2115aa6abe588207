using System.Xml;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	/// <summary>
	/// Before a Property is deleted: the locators of the files its column holds are removed, and
	/// files left without one are handed to the orphan handling. The owning ItemType is copied
	/// onto the delete request, where PropertyOnAfterDelete reads it once the row is gone.
	/// </summary>
	internal class PropertyOnBeforeDelete : CCProxy, IInternalMethod
	{
		internal PropertyOnBeforeDelete(CallContext callContext) : base(callContext) { }

		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			var args = (OnBeforeDeleteEventArgs)eventData;
			var properties = PropertyOnAfterAdd.ReadProperties(CCO, args.IdList);
			foreach (var property in properties)
			{
				if (property.IsFileProperty)
				{
					CommonFileMethods.CheckAndDeleteUnusedFileContainerLocators(CCO, property.SourceId, property.Name, CCO.DB.InnDatabase);
				}
			}

			if (properties.Count > 0)
			{
				XML.SetItemProperty(CCO.XML.GetNotNullRequestItem(inDom), "source_id", properties[0].SourceId);
			}
		}
	}
}
