using System.Collections.Generic;
using System.Xml;

namespace Aras.Server.Core
{
  /// <summary>
  /// Normalize throws exceptions based on its values and a given context.
  /// Example, if a DBUniqueConstraintViolationException is thrown, encase it inside a PropertiesAreNotUniqueException.
  /// </summary>
  internal class ExceptionNormalizer
  {
    private string _inputItemId;
    private ItemTypeInfo _inputItemType;
    private CallContext _cco;
    private XmlElement _inputItemDom;

    internal ExceptionNormalizer(string inputItemId, ItemTypeInfo inputItemType, CallContext cco, XmlElement inputItemDom)
    {
      _inputItemId = inputItemId;
      _inputItemType = inputItemType;
      _inputItemDom = inputItemDom;
      _cco = cco;
    }

    /// <summary>
    /// Receives a "database" exception and returns a better one.
    /// </summary>
    internal InnovatorServerException GetValidException(InnovatorServerException exception)
    {
      {
        // Only unique-key violations are rewritten; everything else comes back unchanged.
        if (exception is DBUniqueConstraintViolationException)
        {
          var keyedProperties = _inputItemType.GetProperties(_cco.Cache);

          // iterate on the properties
          var nrOfKeyedProperties = keyedProperties.Count;
          var failedProperties = new List<FailedPropertyDetails>(nrOfKeyedProperties);
          // Walks backwards, so keyed properties are reported in reverse of the order
          // GetProperties returns them.
          for (var i = nrOfKeyedProperties - 1; i >= 0; i--)
          {
            var property = keyedProperties[i];
            // Only keyed properties can take part in the unique key, so only they are reported.
            if (property.Is_keyed)
            {
              // get the value of the property
              failedProperties.Add(new FailedPropertyDetails(property, XML.GetNodeElement(_inputItemDom, property.Name)));
            }
          }

          // Reports the input item by id with its keyed property values and element, so the new
          // fault can name them.
          var failedItems = new FailedItemDetails(_inputItemType.Name, CriteriaType.Id, _inputItemId, failedProperties.ToArray(), _inputItemDom);
          // The original exception is passed along as the cause.
          var validException = ServerExceptionFactory.Create(_cco.ErrorLookup, typeof(PropertiesAreNotUniqueException),
            failedItems, exception, _cco.GetItem);

          return validException;
        }
      }
      return exception;
    }
  }
}
