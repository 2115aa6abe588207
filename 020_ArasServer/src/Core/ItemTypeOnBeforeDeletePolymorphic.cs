/*
 * Runs before an ItemType is deleted. It reads the stored implementation_type, name and
 * instance_data for the request id and copies them onto the request item, overwriting any values
 * already there. The get response stays in outDom. For a request whose type is not ItemType, it
 * only logs.
 */
using System.Xml;

using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	internal class ItemTypeOnBeforeDeletePolymorphic : CCProxy, IInternalMethod
    {
		internal ItemTypeOnBeforeDeletePolymorphic(CallContext callContext) : base(callContext)
        {
        }

		private void IInternalMethod_Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);
			// The compare is case-sensitive, so any other spelling of ItemType is logged as an
			// error and skipped.
			string itemType = notNullRequestItem.GetAttribute("type");
			if (Operators.CompareString(itemType, "ItemType", false) != 0)
			{
				CCO.Logger.debuglog("itemtype_onbeforedelete_polymorphic:inDom:ERROR", inDom);
				return;
			}
			XmlDocument requestDoc = XML.CreateNewXMLDocument("<Item type='ItemType' select='implementation_type,name,instance_data' />");
			requestDoc.DocumentElement.SetAttribute("id", notNullRequestItem.GetAttribute("id"));
			CCO.GetItem.GetItemInternal(requestDoc, outDom);
			// On a failed lookup, the fault remains in outDom and the request item is not changed.
			if (XML.HasAnyFault(outDom))
			{
				CCO.Logger.debuglog("itemtype_onbeforedelete_polymorphic:error", outDom);
				return;
			}
			XmlElement notNullResponseItem = CCO.XML.GetNotNullResponseItem(outDom);
			CCO.Logger.debuglog("itemtype_onbeforedelete_polymorphic", notNullResponseItem);
			string[] propertyNames = new string[] {
				"implementation_type",
				"name",
				"instance_data"
			};
			foreach (string propertyName in propertyNames)
			{
				XML.SetItemProperty(notNullRequestItem, propertyName, XML.GetNodeElement(notNullResponseItem, propertyName));
			}
		}

		void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
            IInternalMethod_Main(inDom, outDom, eventData);
		}
	}
}
