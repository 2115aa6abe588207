/*
 * Fault detail records that describe which item, property or permission an operation failed on.
 * Each record can write itself as an element in the fault detail namespace. FailedItemDetails
 * identifies the item in one of two ways: by a type plus an id or name value, or by an
 * ItemCriteria that holds an id, an id list or a where clause. It nests one property element for
 * each FailedPropertyDetails it holds. FailedPermissionDetails names the denied permission, and
 * FailedPropertyDetails pairs a property definition with its offending value. Every ToXmlElement
 * needs the fault document it is given to be an XmlDocument, because it creates its element from
 * that document.
 */
using System;
using System.Xml;
using System.Xml.XPath;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
  internal class FailedItemDetails : IExceptionDetail
  {
    /// <summary>
    /// Set only by the ItemCriteria constructor; the value-based constructors leave it null.
    /// </summary>
    private readonly ItemCriteria _itemCriteria;
    private readonly CriteriaType _criteriaType;
    private readonly string _typeName;
    private readonly string _value;
    private readonly FailedPropertyDetails[] _failedProperties;
    /// <summary>
    /// Read by ToXmlElement, which appends one permission element for each entry when the array is
    /// not null.
    /// </summary>
    private FailedPermissionDetails[] _failedPermissions;
    private readonly XmlElement _faultDom;
    /// <summary>
    /// Set to "Item" whenever an item element is supplied, and written out as af:xpath.
    /// </summary>
    private readonly string _xpathToFailedItem;

    /// <summary>
    /// Reads the type and id from the element's attributes. A missing id attribute gives an empty
    /// string, which ToXmlElement then leaves out.
    /// </summary>
    internal FailedItemDetails(XmlElement item) : this(item.GetAttribute("type"), CriteriaType.Id, item.GetAttribute("id"), GetFailedPropertyDetailsArray(), item)
    {}

    internal FailedItemDetails(string typeName, ItemCriteria itemCriteria) : this(typeName, itemCriteria, GetFailedPropertyDetailsArray(), null)
    {}

    internal FailedItemDetails(string typeName, CriteriaType criteriaType, string value) : this(typeName, criteriaType, value, GetFailedPropertyDetailsArray(), null)
    {}

    /// <summary>
    /// Convenience overload that wraps a single property into a one-element array.
    /// </summary>
    internal FailedItemDetails(string typeName, CriteriaType criteriaType, string value, FailedPropertyDetails failedProperty, XmlElement item) : this(typeName, criteriaType, value, new[] { failedProperty }, item)
    {}

    internal FailedItemDetails(string typeName, CriteriaType criteriaType, 
                               string value, FailedPropertyDetails[] failedProperties, XmlElement item)
    {
      // Null becomes empty, so that ToXmlElement needs only one emptiness check to skip the id or
      // name attribute.
      if(string.IsNullOrEmpty(value))
      {
        value = "";
      }
      // An empty array is allowed; the shorter constructors pass one.
      if (failedProperties == null)
      {
        throw new System.ArgumentNullException("failedProperties");
      }
      _criteriaType = criteriaType;
      _typeName = typeName;
      _value = value;

      _failedProperties = failedProperties;
      _faultDom = item;
      if (item != null)
      {
        _xpathToFailedItem = "Item";
      }
    }

    /// <summary>
    /// This path leaves _value null and _criteriaType at its default, so only the criteria block in
    /// ToXmlElement writes an identifying attribute.
    /// </summary>
    internal FailedItemDetails(string typeName, ItemCriteria itemCriteria, FailedPropertyDetails[] failedProperties, XmlElement item)
    {
      if (itemCriteria == null)
      {
        throw new System.ArgumentNullException("itemCriteria");
      }
      if (failedProperties == null)
      {
        throw new System.ArgumentNullException("failedProperties");
      }

      _itemCriteria = itemCriteria;
      _typeName = typeName;
      _failedProperties = failedProperties;
      _faultDom = item;
      if (item != null)
      {
        _xpathToFailedItem = "Item";
      }
    }

    /// <summary>
    /// Each call returns a new empty array, which the shorter constructors use when no properties
    /// are known.
    /// </summary>
    private static FailedPropertyDetails[] GetFailedPropertyDetailsArray()
    {
      return new FailedPropertyDetails[0];
    }

    public string GetNameOfDetail { get; set; }

    internal string Type
    {
      get
      {
        return _typeName;
      }
    }

    /// <summary>
    /// Joins each property's error text with a comma and a space. Each text is read against the
    /// faulting item element. With no properties the result is an empty string.
    /// </summary>
    internal string GetAllPropertiesAsString(IGetItemProxy getItem)
    {
      var values = new string[_failedProperties.Length];
      for (var i = 0; i <= _failedProperties.Length - 1; i++)
      {
        values[i] = _failedProperties[i].PropertyInfo.GetPropertyStringForError(_faultDom, getItem);
      }
      return string.Join(", ", values);
    }

    public IXPathNavigable ToXmlElement(IXPathNavigable faultDom)
    {
      // Requires faultDom to be an XmlDocument; otherwise the cast yields null and this call
      // throws.
      var itemElement = (faultDom as XmlDocument).CreateElement("af", "item", ServerXmlNamespaces.FaultDetail);

      if (!string.IsNullOrEmpty(_typeName))
      {
        itemElement.SetAttribute("af:type", _typeName);
      }
      // Example: type Part, Name criteria and value P-1 give af:type="Part" and af:name="P-1". Any
      // other CriteriaType adds no attribute.
      if (!string.IsNullOrEmpty(_value))
      {
        switch (_criteriaType)
        {
          case CriteriaType.Id:
            itemElement.SetAttribute("af:id", _value);
            break;
          case CriteriaType.Name:
            itemElement.SetAttribute("af:name", _value);
            break;
        }
      }
      // Only the criteria constructor sets this field, so this block and the one above never both
      // write af:id for the same instance.
      if (_itemCriteria != null)
      {
        // Criteria types other than Id, Idlist and Where add no attribute.
        switch (_itemCriteria.CriteriaType)
        {
          case ItemCriteriaType.Id:
            itemElement.SetAttribute("af:id", _itemCriteria.ParamValue);
            break;
          case ItemCriteriaType.Idlist:
            itemElement.SetAttribute("af:idlist", _itemCriteria.ParamValue);
            break;
          case ItemCriteriaType.Where:
            itemElement.SetAttribute("af:where", _itemCriteria.ParamValue);
            break;
        }
      }
      if (!string.IsNullOrEmpty(_xpathToFailedItem))
      {
        itemElement.SetAttribute("af:xpath", _xpathToFailedItem);
      }
      // Property elements are appended in array order, after all the attributes.
      if (_failedProperties != null)
      {
        var loopTo = _failedProperties.Length - 1;
        for (var i = 0; i <= loopTo; i++)
        {
          var propertyElenent = (XmlElement)_failedProperties[i].ToXmlElement(faultDom);
          itemElement.AppendChild(propertyElenent);
        }
      }
      if (_failedPermissions != null)
      {
        for (var i = 0; i <= _failedPermissions.Length - 1; i++)
        {
          var permElement = (XmlElement)_failedPermissions[i].ToXmlElement(faultDom);
          itemElement.AppendChild(permElement);
        }
      }
      return itemElement;
    }
  }

  internal class FailedPermissionDetails : IExceptionDetail
  {
    private readonly PermissionType _permissionType;
    private readonly string _itemTypeName;
    /// <summary>
    /// Holds the itemId constructor argument, which is written as af:id.
    /// </summary>
    private readonly string _itemTypeId;

    /// <summary>
    /// Readable permission name for messages. can_discover and any unlisted value fall back to the
    /// enum member's own name.
    /// </summary>
    internal string PermissionTypeToString
    {
      get
      {
        switch (_permissionType)
        {
          case PermissionType.can_get:
            return "get";
          case PermissionType.can_add:
            return "add";
          case PermissionType.can_discover:
            break;
          case PermissionType.can_update:
            return "update";
          case PermissionType.can_delete:
            return "delete";
          case PermissionType.can_change_access:
            return "change access";
        }

        return _permissionType.ToString();
      }
    }

    internal FailedPermissionDetails(PermissionType permissionType, string itemTypeName, string itemId)
    {
      _permissionType = permissionType;
      _itemTypeName = itemTypeName;
      _itemTypeId = itemId;
    }

    public string GetNameOfDetail { get; set; }

    public IXPathNavigable ToXmlElement(IXPathNavigable faultDom)
    {
      var permElement = (faultDom as XmlDocument).CreateElement("af", "permission", ServerXmlNamespaces.FaultDetail);

      // Stays "unknown" for can_discover and for any value not listed.
      string typeName = "unknown";
      switch (_permissionType)
      {
        case PermissionType.can_get:
          typeName = "can_get";
          break;
        case PermissionType.can_add:
          typeName = "can_add";
          break;
        case PermissionType.can_discover:
          break;
        case PermissionType.can_update:
          typeName = "can_update";
          break;
        case PermissionType.can_delete:
          typeName = "can_delete";
          break;
        case PermissionType.can_change_access:
          typeName = "can_change_access";
          break;
      }
      permElement.SetAttribute("af:type", typeName);

      // Empty item type names and ids are left out instead of being written as empty attributes.
      if (!String.IsNullOrEmpty(_itemTypeName))
      {
        permElement.SetAttribute("af:itemtype", _itemTypeName);
      }
      if (!String.IsNullOrEmpty(_itemTypeId))
      {
        permElement.SetAttribute("af:id", _itemTypeId);
      }

      return permElement;
    }
  }

  internal class FailedPropertyDetails : IExceptionDetail
  {
    private readonly PropertyInfo _propertyInfo;
    private readonly string _propertyValue;

    internal FailedPropertyDetails(PropertyInfo propertyInfo, string propertyValue)
    {
      _propertyInfo = propertyInfo;
      _propertyValue = propertyValue;
    }

    public string GetNameOfDetail { get; set; }

    internal PropertyInfo PropertyInfo
    {
      get
      {
        return _propertyInfo;
      }
    }

    public IXPathNavigable ToXmlElement(IXPathNavigable faultDom)
    {
      var propertyElenent = (faultDom as XmlDocument).CreateElement("af", "property", ServerXmlNamespaces.FaultDetail);

      // The element name comes from the property definition, and the value from the raw string
      // stored at construction.
      propertyElenent.SetAttribute("af:name", _propertyInfo.Name);
      propertyElenent.SetAttribute("af:value", _propertyValue);

      return propertyElenent;
    }

  }
}
