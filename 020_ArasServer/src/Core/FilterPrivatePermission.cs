using System.Diagnostics.CodeAnalysis;
using Aras.VisualBasic.CompilerServices;
using System.Xml;
using System;

namespace Aras.Server.Core{
  /// <summary>
  /// Adds is_private ne 1 to searches, unless the request already targets a Permission or private
  /// items explicitly.
  /// </summary>
  internal class FilterPrivatePermission : CCProxy, IInternalMethod{
    internal FilterPrivatePermission(CallContext callContext):base(callContext){	
    }

    [SuppressMessage("Microsoft.Performance","CA1822:MarkMembersAsStatic")]
    private void IInternalMethod_Main(XmlDocument inDom, XmlDocument outDom, object eventData){
      XmlElement selectSingleNode = (XmlElement)inDom.SelectSingleNode("/Item");
      bool addPrivateFilter = true;	  
      // A request by id fetches a known item, so no filter is added.
      if (selectSingleNode.HasAttribute("id")){
        addPrivateFilter = false;
      }

      if (addPrivateFilter){
        XmlNodeList nodeList = selectSingleNode.SelectNodes("self::Item//id");
        int i = 0;
        XmlNode id = null;
        XmlNode xmlNode = null;
        i = 0;
        for (; i <= nodeList.Count - 1; i = checked(i + 1)){
          id = nodeList.Item(i);
          // Climbs out of nested AND/OR wrappers so the check below sees the Item that really owns
          // the criterion.
          for (xmlNode = id.ParentNode; (Operators.CompareString(xmlNode.LocalName, "AND", false) == 0) | (Operators.CompareString(xmlNode.LocalName, "OR", false) == 0); xmlNode = id.ParentNode){
            id = id.ParentNode;
          }

          // A search nested inside a Permission item keeps all permissions visible.
          if (id.ParentNode.SelectSingleNode("self::Item[@type='Permission']") != null){
            addPrivateFilter = false;
          }
        }

        if (addPrivateFilter){
          // Relationship searches are left unfiltered.
          nodeList = selectSingleNode.SelectNodes("self::Item[@relationship_type]");
          if (nodeList.Count > 0){
            addPrivateFilter = false;
          }

          // Explicitly asking for private items, by eq, like or no condition, switches the filter
          // off.
          nodeList = selectSingleNode.SelectNodes("self::Item//is_private[.='1' and (@condition='eq' or @condition='like' or not(@condition))]");
          i = 0;
          for (; i <= nodeList.Count - 1; i = checked(i + 1)){
            id = nodeList.Item(i);
            for (xmlNode = id.ParentNode; (Operators.CompareString(xmlNode.LocalName, "AND", false) == 0) | (Operators.CompareString(xmlNode.LocalName, "OR", false) == 0); xmlNode = id.ParentNode){
              id = id.ParentNode;
            }

            if (id.ParentNode.SelectSingleNode("self::Item[@type='Permission']") != null){
              addPrivateFilter = false;
            }
          }
        }
      }

      if (addPrivateFilter){
        XmlElement xmlElement = inDom.CreateElement("is_private");
        xmlElement.SetAttribute("condition", "ne");
        xmlElement.InnerText = "1";
        // Appended to the root Item, so it narrows only the top-level search.
        inDom.SelectSingleNode("/Item").AppendChild(xmlElement);
      }
    }

    void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, Object eventData){
      IInternalMethod_Main(inDom, outDom, eventData);
    }
  }
}
