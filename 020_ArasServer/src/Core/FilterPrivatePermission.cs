/*
 * Adds an is_private ne 1 condition to a get request's /Item unless the request already targets
 * something specific. It skips the filter when the item has an id attribute, when it has a
 * relationship_type attribute, or when an id criterion belongs to a Permission item. It also skips
 * it when an is_private = 1 criterion (eq, like or no condition) belongs to a Permission item. The
 * request document is changed in place; outDom and eventData are not used.
 */
using System.Diagnostics.CodeAnalysis;
using Aras.VisualBasic.CompilerServices;
using System.Xml;
using System;

namespace Aras.Server.Core{
  internal class FilterPrivatePermission : CCProxy, IInternalMethod{
    internal FilterPrivatePermission(CallContext callContext):base(callContext){	
    }

    [SuppressMessage("Microsoft.Performance","CA1822:MarkMembersAsStatic")]
    private void IInternalMethod_Main(XmlDocument inDom, XmlDocument outDom, object eventData){
      // Only the root element named Item is examined; a request without one would fail on the next
      // line.
      XmlElement requestItem = (XmlElement)inDom.SelectSingleNode("/Item");
      bool addPrivateFilter = true;	  
      if (requestItem.HasAttribute("id")){
        addPrivateFilter = false;
      }

      if (addPrivateFilter){
        XmlNodeList nodeList = requestItem.SelectNodes("self::Item//id");
        int i = 0;
        XmlNode id = null;
        XmlNode parent = null;
        i = 0;
        for (; i <= nodeList.Count - 1; i = checked(i + 1)){
          id = nodeList.Item(i);
          // The walk climbs through any AND/OR wrappers so the check below sees the Item that owns
          // the criterion. For Item/AND/OR/id it climbs to the AND node, whose parent is the Item.
          for (parent = id.ParentNode; (Operators.CompareString(parent.LocalName, "AND", false) == 0) | (Operators.CompareString(parent.LocalName, "OR", false) == 0); parent = id.ParentNode){
            id = id.ParentNode;
          }

          // Matching any one criterion is enough; the loop keeps running but the flag can only be
          // cleared.
          if (id.ParentNode.SelectSingleNode("self::Item[@type='Permission']") != null){
            addPrivateFilter = false;
          }
        }

        if (addPrivateFilter){
          // self:: matches only the root itself, so this tests whether the request item carries a
          // relationship_type attribute.
          nodeList = requestItem.SelectNodes("self::Item[@relationship_type]");
          if (nodeList.Count > 0){
            addPrivateFilter = false;
          }

          nodeList = requestItem.SelectNodes("self::Item//is_private[.='1' and (@condition='eq' or @condition='like' or not(@condition))]");
          i = 0;
          for (; i <= nodeList.Count - 1; i = checked(i + 1)){
            id = nodeList.Item(i);
            for (parent = id.ParentNode; (Operators.CompareString(parent.LocalName, "AND", false) == 0) | (Operators.CompareString(parent.LocalName, "OR", false) == 0); parent = id.ParentNode){
              id = id.ParentNode;
            }

            if (id.ParentNode.SelectSingleNode("self::Item[@type='Permission']") != null){
              addPrivateFilter = false;
            }
          }
        }
      }

      if (addPrivateFilter){
        XmlElement isPrivate = inDom.CreateElement("is_private");
        isPrivate.SetAttribute("condition", "ne");
        isPrivate.InnerText = "1";
        // The condition is appended after the existing criteria of the root Item.
        inDom.SelectSingleNode("/Item").AppendChild(isPrivate);
      }
    }

    /// <summary>
    /// The interface entry point delegates to the private implementation.
    /// </summary>
    void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, Object eventData){
      IInternalMethod_Main(inDom, outDom, eventData);
    }
  }
}
