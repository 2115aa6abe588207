/*
 * Runs before an ItemType is updated, and only when implementation_type is exactly "polymorphic".
 * If is_relationship is "1", it sets a fault in outDom. The request is always logged.
 */
using System;
using System.Xml;

using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	internal class ItemTypeOnBeforeUpdatePolymorphic : CCProxy, IInternalMethod
    {
		internal ItemTypeOnBeforeUpdatePolymorphic(CallContext callContext) : base(callContext)
        {
        }

		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);
			if (!string.Equals(XML.GetNodeElement(notNullRequestItem, "implementation_type"),
			     "polymorphic", StringComparison.Ordinal)) return;
			string nodeElement = XML.GetNodeElement(notNullRequestItem, "is_relationship");
			if (nodeElement != null && Operators.CompareString(nodeElement, "1", false) == 0)
				XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("itemtype_onbeforesetisrelationship_polymorphic"));
			CCO.Logger.debuglog("itemtype_onbeforeupdate_polymorphic", inDom);
		}
	}
}
