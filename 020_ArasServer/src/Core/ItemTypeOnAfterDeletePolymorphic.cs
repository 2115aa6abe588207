/*
 * After a polymorphic ItemType is deleted, removes the List item with the same name and drops the
 * view named by the item type's instance_data; other implementation types return at once. A
 * nonzero fault from the List get is copied to outDom and stops the method, leaving the view in
 * place. When the result has neither a nonzero nor a zero fault, the returned List is unlocked if
 * needed and then deleted. In both of these cases the view is then dropped.
 */
using System.Security;
using System.Xml;
using Aras.VisualBasic.CompilerServices;
using Aras.Diagnostics;

namespace Aras.Server.Core
{
	internal class ItemTypeOnAfterDeletePolymorphic : CCProxy, IInternalMethod
    {
        internal ItemTypeOnAfterDeletePolymorphic(CallContext callContext)
            : base(callContext)
        {
        }

        private void IInternalMethod_Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
			XmlElement currentItemType = CCO.XML.GetNotNullRequestItem(inDom);
            string tempNodeElem = XML.GetNodeElement(currentItemType, "implementation_type");
			if(Operators.CompareString(tempNodeElem, "polymorphic", false) != 0)
			{
				return;
			}
			CCO.Logger.debuglog("itemtype_onafterdelete_polymorphic", inDom);

			string nameValue = XML.GetNodeElement(currentItemType, "name");
			string instanceData = XML.GetNodeElement(currentItemType, "instance_data");
			XmlDocument listQueryDom = XML.CreateNewXMLDocument();
			XmlDocument listResultDom = XML.CreateNewXMLDocument();
			listQueryDom.LoadXml("<Item type='List' levels='1'><name>" + SecurityElement.Escape(nameValue) + "</name><Relationships/></Item>");

			CCO.GetItem.GetItemInternal(listQueryDom, listResultDom);
			
			if(XML.HasNonZeroFault(listResultDom))
			{
				XML.CopyXmlDocument(outDom, listResultDom);
				return;
			}
			else if(!XML.HasZeroFault(listResultDom))
			{
				// The query document is reused as the delete request by switching its action to
				// delete and setting the id of the List that was found.
				XmlElement listForDelete = CCO.XML.GetNotNullRequestItem(listQueryDom);
				XmlElement listData = CCO.XML.GetNotNullResponseItem(listResultDom);
				listForDelete.SetAttribute("action", "delete");
				listForDelete.SetAttribute("id", listData.GetAttribute("id"));
				
				// A non-empty locked_by_id means the List is locked, so it is unlocked before the
				// delete is issued.
				if(Operators.CompareString(XML.GetNodeElement(listData, "locked_by_id"), "", false) != 0)
				{
					CCO.LockUnlock.UnlockItem(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables, CCO.ErrorLookup, CCO.ServerEvents, CCO.GetItem, CCO.DeleteItem, listQueryDom, outDom);
				}
				
				CCO.DeleteItem.DeleteItemInternal(listQueryDom, outDom);
			}

			InnDatabase.DropView(instanceData); 
		}
		void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			IInternalMethod_Main(inDom, outDom, eventData);
		}
    }
}
