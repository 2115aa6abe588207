/*
 * Builds a nested item tree from a request item whose relationship carries repeatProp and
 * repeatTimes attributes. The constructor reads those attributes, the root id and both item types,
 * then picks a strategy from the root's resolution attribute, falling back to the legacy strategy
 * when it does not parse. GetItemRepeatConfig asks that strategy for a parent-to-children id map,
 * fetches every listed item in one item query, indexes the results by id, and lets the strategy
 * splice clones of them into a copy of the root up to repeatTimes levels. The same strategy
 * instance must serve all these calls, because only it knows the shape of its dependency map.
 */
using System.Xml;
using System.Collections;
using System.Collections.Generic;

namespace Aras.Server.Core
{
	internal class GetItemRepeatConfigImplementation
	{
		private readonly IGetItemRepeatConfigStrategy _getItemRepeatConfigStrategy;

		enum ResolutionType
		{
			AsSaved,
			Released,
			Current
		}
		
		private readonly int _pRepeatTimes;
		private readonly string _pRootItemId;
		private readonly ItemTypeInfo _pRootItemType;
		private readonly string _pRepeatPropertyName;
		private IGetItemProxy getItem;
		private readonly ItemTypeInfo _pRepeatItemType;

		internal GetItemRepeatConfigImplementation(IXml xml, ICache cache, IDatabase database, IGetItemProxy getItem, XmlDocument itemDom)
		{
			XmlElement itemElem = xml.GetNotNullRequestItem(itemDom);
			this.getItem = getItem;
			XmlElement repeatConfigRelElem =
				(XmlElement)itemElem.SelectSingleNode(".//Relationships/Item[@repeatProp]");

			//created repeatConfigRelElem could be used if we add more functionality
			if (repeatConfigRelElem == null)
			{
				// SelectSingleNode takes the first relationship with repeatProp anywhere below the
				// request item; without one, no repeat can be resolved.
				throw new System.ArgumentException(@".//Relationships/Item[@repeatProp] is missing", "itemDom");
			}
            _pRepeatPropertyName = repeatConfigRelElem.GetAttribute(@"repeatProp");
            //get config for reference (related_id attribute)
            //ignore expand attribute
		    if (string.Equals(_pRepeatPropertyName, "related_id", System.StringComparison.Ordinal))
		    {
                // With related_expand at 0, the returned related_id holds the id as text, which
                // the strategies read as InnerText and replace with a cloned item.
                repeatConfigRelElem.SetAttribute("related_expand", "0");
		    }
			// GetAttribute returns an empty string when repeatTimes is absent, and Convert.ToInt32
			// throws FormatException on that or on any non-numeric text.
			_pRepeatTimes =
				System.Convert.ToInt32(repeatConfigRelElem.GetAttribute(@"repeatTimes"),
				System.Globalization.CultureInfo.InvariantCulture);
			_pRootItemId = xml.GetNotEmptyId(itemElem);
			_pRootItemType = cache.GetItemTypeFromCache(itemElem);
			_pRepeatItemType = cache.GetItemTypeFromCache(repeatConfigRelElem);

			string requestedResoluton = itemElem.GetAttribute("resolution");
			ResolutionType enumResulution = ResolutionType.AsSaved;
			// TryParse is case-sensitive here, so "current" fails and goes to the legacy strategy;
			// digit strings also parse, e.g. "2" gives Current.
			if(System.Enum.TryParse(requestedResoluton, out enumResulution))
			{
				switch(enumResulution)
				{
					case ResolutionType.AsSaved:
						_getItemRepeatConfigStrategy = new AsSavedGetItemRepeatConfigStrategy(xml, cache, database, getItem, itemElem, _pRootItemId, _pRootItemType, _pRepeatPropertyName, _pRepeatItemType, _pRepeatTimes);
						break;
					case ResolutionType.Released:
						_getItemRepeatConfigStrategy = new ReleasedGetItemRepeatConfigStrategy(xml, cache, database, getItem, itemElem, _pRootItemId, _pRootItemType, _pRepeatPropertyName, _pRepeatItemType, _pRepeatTimes);
						break;
					case ResolutionType.Current:
						_getItemRepeatConfigStrategy = new CurrentGetItemRepeatConfigStrategy(xml, cache, database, getItem, itemElem, _pRootItemId, _pRootItemType, _pRepeatPropertyName, _pRepeatItemType, _pRepeatTimes);
						break;
				}
			}
			else
			{
				_getItemRepeatConfigStrategy = new LegacyGetItemRepeatConfigStrategy(xml, cache, database, getItem, itemElem, _pRootItemId, _pRootItemType, _pRepeatPropertyName, _pRepeatItemType, _pRepeatTimes);
			}
		}

		/// <summary>
		/// returns combined item envelope
		/// </summary>
		/// <returns></returns>
		internal XmlElement GetItemRepeatConfig()
		{
			// repeatTimes doubles as the depth limit for both collecting dependencies and building
			// the tree.
			IDictionary itemDependencies = _getItemRepeatConfigStrategy.GetDictionaryOfItemDependencies(_pRepeatTimes);

			//get these items, including all data
			XmlDocument queryOutDom = GetItemsForDictionary(itemDependencies);

			// A fault from the item query is passed back whole instead of building a tree.
			if (XML.HasAnyFault(queryOutDom))
			{
				return queryOutDom.DocumentElement;
			}
			//move soap result elements to dictionary
			IDictionary ids = GetDictionaryFromData(queryOutDom);

			//for each element if resolved collection fill it.
			//have to be deep clode before. 
			//also we should copy repeat element tree
			//out:like
			//<item.../>
			//<Item>
			//<ResolvedCollection>
			//<item.../>
			//<Item>....to repeat times...</Item>
			//</ResolvedCollection>
			//</Item>

			XmlElement rootItem = (XmlElement)ids[_pRootItemId];
            // The clone leaves the dictionary entry untouched, since the strategies clone entries
            // from that same dictionary for every occurrence of an id.
            rootItem = (XmlElement)rootItem.CloneNode(true);
			// Shared through the whole recursion, so each id is expanded at most once; later
			// occurrences, including circular references, stay unexpanded.
			List<string> expandedIdList = new List<string>();

			_getItemRepeatConfigStrategy.BuildItemStructure(ids, rootItem, itemDependencies, _pRepeatTimes, expandedIdList);

			return rootItem;
		}

        private XmlDocument GetItemsForDictionary(IDictionary dict)
        {
            // The flat list starts with the root id and has duplicates removed.
            List<string> flatIDListOfItemDependencies = _getItemRepeatConfigStrategy.GetFlatIDListOfItemDependencies(dict);
			
            XmlDocument queryDom = _getItemRepeatConfigStrategy.GetGetItemQueryTemplate(flatIDListOfItemDependencies);
			
            XmlDocument queryOutDom = XML.CreateNewXMLDocument();
            getItem.GetItemInternal(queryDom, queryOutDom);
            return queryOutDom;
        }

		/// <summary>
		/// converts soap returned envelope to dictionary
		/// </summary>
		/// <param name="queryOutDom"></param>
		/// <returns></returns>
		private static IDictionary GetDictionaryFromData(XmlNode queryOutDom)
		{
			Dictionary<string, XmlElement> res = new Dictionary<string, XmlElement>();
			XmlElement resultNode = (XmlElement)queryOutDom.SelectSingleNode(@"/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");
			foreach (XmlElement curElem in resultNode.ChildNodes)
			{
				// Dictionary.Add throws ArgumentException if two result items share an id.
				res.Add(curElem.GetAttribute(@"id"), curElem);
			}
			return res;
		}
	}
}
