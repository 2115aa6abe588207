/*
 * Runs before a Morphae relationship is added or updated. It throws NotSupportedException when
 * related_id equals the entry stored under "File" in SpecialItemTypes, so that ItemType can never
 * be a morph.
 */
using System;
using System.Xml;

namespace Aras.Server.Core
{
	internal class MorphaeOnBeforeAddAndUpdate : CCProxy, IInternalMethod 
    {
		internal MorphaeOnBeforeAddAndUpdate(CallContext callContext) : base(callContext)
        {
        }

		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);
			string itemProperty = CCO.XML.GetItemProperty(notNullRequestItem, "related_id");
			if (string.Equals(itemProperty, (Files.CommonFileMethods.SpecialItemTypes["File"])))
			{
				throw new NotSupportedException("ItemType File can not be used as poly source.");
			}
		}
	}
}
