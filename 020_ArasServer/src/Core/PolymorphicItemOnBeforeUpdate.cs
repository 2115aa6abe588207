/*
 * Blocks updates: when ItemIsPolymorphic holds for the request item, it sets the
 * polymorphic_item_onBeforeUpdate fault in outDom. Otherwise nothing is changed.
 */
using System.Xml;

using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	internal class PolymorphicItemOnBeforeUpdate : CCProxy, IInternalMethod
    {
		internal PolymorphicItemOnBeforeUpdate(CallContext callContext) : base(callContext)
        {
        }

		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);
			if (CCO.Utilities.ItemIsPolymorphic(notNullRequestItem))
			{
				XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("polymorphic_item_onBeforeUpdate"));
            }
		}
	}
}
