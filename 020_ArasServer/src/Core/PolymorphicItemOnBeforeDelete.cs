/*
 * Blocks deletes: when ItemIsPolymorphic holds for the request item, it sets the
 * polymorphic_item_onBeforeDelete fault in outDom. Otherwise outDom is left as it is.
 */
using System.Xml;

using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	internal class PolymorphicItemOnBeforeDelete : CCProxy, IInternalMethod 
    {
		internal PolymorphicItemOnBeforeDelete(CallContext callContext) : base(callContext)
        {
        }

		private void IInternalMethod_Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);
			if (CCO.Utilities.ItemIsPolymorphic(notNullRequestItem))
			{
				XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("polymorphic_item_onBeforeDelete"));
			}
		}

		/// <summary>
		/// The interface entry point only forwards to the private method.
		/// </summary>
		void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
            IInternalMethod_Main(inDom, outDom, eventData);
		}
	}
}
