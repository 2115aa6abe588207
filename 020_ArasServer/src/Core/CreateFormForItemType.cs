/*
 * Runs after an ItemType is added and makes sure a default Form exists for it. It reads the new
 * type's name and id from the request. For a relationship type it first queries the type's
 * Properties to decide whether a form is wanted at all. It then looks for a View linking the type
 * to a Form of the same name and, when there is none, builds one through FormFromItemType with the
 * default view type. Query results and error messages all go to outDom, so each fault check reads
 * the output of the call just before it.
 */
using System;
using System.Linq;
using System.Web;
using System.Xml;
using Aras.Server.Core;

namespace Aras.Server.Core {
internal class CreateFormForItemType : CCProxy, IInternalMethod
{
    internal CreateFormForItemType(CallContext callContext): base(callContext)
    {
    }
    /// <summary>
    /// Explicit interface implementation that only forwards to the private method holding the
    /// logic.
    /// </summary>
    void IInternalMethod.Main(XmlDocument inDom
    , XmlDocument outDom
    , Object eventData)
    {
        IInternalMethod_Main(inDom, outDom, eventData);
    }

    void IInternalMethod_Main(XmlDocument inDom
    , XmlDocument outDom
    , Object eventData)
    {
        //need to create other views for this ItemType if their doesn't exist
        XmlElement reqEl = CCO.XML.GetNotNullRequestItem(inDom);
        // eventData is cast without a check, so the method must be called with
        // OnAfterAddEventArgs; RelatedId is read from it only in the relationship branch.
        OnAfterAddEventArgs args = (OnAfterAddEventArgs)eventData;

        String ItemTypeName = XML.GetNodeElement(reqEl, "name");

        // An empty name stops the method with a general server fault, since the name is needed
        // both for the View lookup and for the new Form.
        if(ItemTypeName == "") {
            String errorMessage = CCO.ErrorLookup.Lookup("Main_ItemTypeNameRequired");
            XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorMessage);
            return;
        }

        XmlDocument doc = XML.CreateNewXMLDocument();
        String ItemTypeId = reqEl.GetAttribute("id");
        String IsRelationship = XML.GetNodeElement(reqEl, "is_relationship");

        if(IsRelationship.Equals("1")) {
            doc.LoadXml("<Item type='Property' action='get' select='name'><source_id>" + System.Security.SecurityElement.Escape(ItemTypeId) + "</source_id></Item>");
            CCO.GetItem.GetItemInternal(doc, outDom);
            // A non-zero fault is a real error and is left in outDom as the response; a fault that
            // survives this check is then treated as an empty result.
            if(XML.HasNonZeroFault(outDom)) {
                return;
            }

            if(XML.HasAnyFault(outDom)) {
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "No items of type Property were found");
                return;
            }

            XmlNodeList properties = outDom.SelectNodes("//Item[@type='Property']/name");

            XmlNode prop = null;
            bool bFound = false;

            // Looks for the first property whose name is not matched by
            // Constants.SystemProperties; one such property is enough to go on and create the
            // form.
            foreach(XmlNode itm in properties) {
                prop = itm;
                if(!Constants.SystemProperties.IsMatch(prop.InnerText)) {
                    bFound = true;
                    break;
                }
            }

            // With only system properties, the form is still made when the event carries no
            // RelatedId; otherwise the method answers Ok. and creates nothing.
            if(!bFound) {
                if(args.RelatedId == "") {
                    bFound = true;
                }
            }

            if(!bFound) {
                CCO.XML.MakeResponseMessage(outDom, "Ok.");
                return;
            }
        }

        // Queries for a View whose source is this ItemType and whose related Form has the same
        // name as the type; values are escaped because they are spliced into the AML text.
        doc.LoadXml("<Item type='View' action='get' select='id'><source_id>" + System.Security.SecurityElement.Escape(ItemTypeId) + "</source_id><related_id><Item type='Form'><name>" + System.Security.SecurityElement.Escape(ItemTypeName) + "</name></Item></related_id></Item>");

        CCO.GetItem.GetItemInternal(doc, outDom);
        if(XML.HasNonZeroFault(outDom)) {
            return;
        }

        // Here a remaining fault means no such View exists, so a form named after the ItemType is
        // generated with view type default; when a View is found, the get result stays as the
        // response.
        if(XML.HasAnyFault(outDom)) {
            doc.LoadXml("<FormFromItemType><FormName>" + System.Security.SecurityElement.Escape(ItemTypeName) + "</FormName><ItemTypeName>" + System.Security.SecurityElement.Escape(ItemTypeName) + "</ItemTypeName><ViewType>default</ViewType></FormFromItemType>");
            CCO.Utilities.FormFromItemType(doc, outDom);
        }
    }
};

} // namespace
