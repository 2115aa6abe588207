/*
 * Runs before an ItemType is added and acts only when implementation_type is exactly
 * "polymorphic", using an ordinal compare. It sets is_versionable to 1 when the request omits it.
 * It sets a fault when is_relationship is "1". The request is logged even after a fault.
 */
using System;
using System.Xml;

using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	internal class ItemTypeOnBeforeAddPolymorphic : CCProxy, IInternalMethod
    {
		internal ItemTypeOnBeforeAddPolymorphic(CallContext callContext) : base(callContext)
        {
        }

		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);
			if (!string.Equals(XML.GetNodeElement(notNullRequestItem, "implementation_type"),
			     "polymorphic", StringComparison.Ordinal)) return;
			if (XML.GetNodeElement(notNullRequestItem, "is_versionable") == null)
				XML.SetItemProperty(notNullRequestItem, "is_versionable", "1");
			string nodeElement = XML.GetNodeElement(notNullRequestItem, "is_relationship");
			if (nodeElement != null && Operators.CompareString(nodeElement, "1", false) == 0)
				XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("itemtype_onbeforesetisrelationship_polymorphic"));
			CCO.Logger.debuglog("itemtype_onbeforeadd_polymorphic", inDom);
		}
	}
}
