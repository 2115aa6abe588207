using System.Collections;
using System.Collections.Generic;
using System.Xml;
using System;
using System.Text.RegularExpressions;
using Aras.IOM;
using System.Linq;

namespace Aras.Server.Core
{
	/// <summary>
	/// Template for expanding one repeat relationship down to a depth: collect the id graph level
	/// by level, fetch every involved item in one query, then nest clones of those items under
	/// their parents.
	/// </summary>
	internal abstract class BaseGetItemRepeatConfigStrategy : IGetItemRepeatConfigStrategy
	{
		private ICache cache;
		private IXml xml;
		private IGetItemProxy getItem;

		private IDatabase pInnDatabase;
		private int pRepeatTimes;
		private string pRootItemID;
		private ItemTypeInfo pRootItemType;
		private string pRepeatPropertyName;
		private ItemTypeInfo pRepeatItemType;

		private XmlElement pItemElement;

		/// <summary>
		/// returns query with single parameter- parent ID
		/// </summary>
		/// <returns></returns>
		public abstract InnovatorDBCommand GetChildItemQuery();

		public abstract XmlDocument GetGetItemQueryTemplate(List<string> idList);

		internal BaseGetItemRepeatConfigStrategy(IXml xml, ICache cache, IDatabase database, IGetItemProxy getItem,
				XmlElement itemElement, string rootItemId, ItemTypeInfo rootItemType, string repeatPropertyName,
				ItemTypeInfo repeatItemType, int repeatTimes)
		{
			this.xml = xml;
			this.cache = cache;
			this.getItem = getItem;
			this.pInnDatabase = database;
			this.pItemElement = itemElement;
			this.pRootItemID = rootItemId;
			this.pRootItemType = rootItemType;
			this.pRepeatPropertyName = repeatPropertyName;
			this.pRepeatItemType = repeatItemType;
			this.pRepeatTimes = repeatTimes;
		}

		protected IXml Xml
		{
			get { return xml; }
		}

		protected ICache Cache
		{
			get { return cache; }
		}

		protected IGetItemProxy GetItem
		{
			get { return getItem; }
		}

		protected IDatabase Db
		{
			get { return pInnDatabase; }
		}

		protected XmlElement ItemElement
		{
			get { return pItemElement; }
		}

		protected string RootItemID
		{
			get { return pRootItemID; }
		}

		protected ItemTypeInfo RootItemType
		{
			get { return pRootItemType; }
		}

		protected string RepeatPropertyName
		{
			get { return pRepeatPropertyName; }
		}

		/// <summary>
		/// repeat property name checked to be a plain column name before it is put into SQL
		/// </summary>
		protected string SafeRepeatPropertyName
		{
			// The name is formatted straight into SQL text, so only identifier characters pass;
			// null or empty is returned as is and reaches the SQL unchanged.
			get
			{
				if (!string.IsNullOrEmpty(pRepeatPropertyName) && !Regex.IsMatch(pRepeatPropertyName, "^[A-Za-z_][A-Za-z0-9_]*$"))
				{
					throw new ArgumentException("Invalid repeat property name", "repeatPropertyName");
				}
				return pRepeatPropertyName;
			}
		}

		protected ItemTypeInfo RepeatItemType
		{
			get { return pRepeatItemType; }
		}

		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811")]
		protected int RepeatTimes
		{
			get { return pRepeatTimes; }
		}

		/// <summary>
		/// returns ids graph based on relations        
		/// </summary>
		/// <returns>dictionary of ids dependencies
		/// dictionary of id, dependent ids</returns>
		public virtual System.Collections.IDictionary GetDictionaryOfItemDependencies(int depth)
		{
			// One command is built once and reused for every parent, only its single parameter
			// value changes between executions.
			InnovatorDBCommand query = GetChildItemQuery();
			//return dictionary
			Dictionary<string, List<string>> returnDict = new Dictionary<string, List<string>>();
			//last obtained id list
			List<string> lastAddedIds = new List<string>();
			//to start cycle with rootID
			lastAddedIds.Add(RootItemID);
			//deduct one level because level 0 means document root element
			//each next level ID passed in root doc are level 1 (FOR etadpm only) 
			depth--;
			//cycle by levels
			while (lastAddedIds.Count > 0 && depth != 0)
			{			
				//decrement depth
				depth--;
				//reset newLastAdded list
				List<string> newLastAddedIDs = new List<string>();

				//cycle by id
				for (int curParentIDPos = 0; curParentIDPos <= lastAddedIds.Count - 1; curParentIDPos++)
				{
					// A parent already in the dictionary is skipped, so an id seen twice or a
					// cycle is queried only once and its children are not queued again.
					string curParentID = lastAddedIds[curParentIDPos];
					List<string> childIDList = null;
					//if not found in cache - collect child ids 
					if (!returnDict.TryGetValue(curParentID, out childIDList))
					{
						childIDList = new List<string>();

						// Parameter 0 is the @parentID declared by GetChildItemQuery; the query
						// must keep exactly that one parameter first.
						query.Parameters[0].Value = curParentID;
						InnovatorDataSet CIDRes = InnovatorDatabase.ExecuteSelectCommand(query);
						//cycle by ids
						for (int curChildIDPos = 0; curChildIDPos <= CIDRes.RowsNumber - 1; curChildIDPos++)
						{
							//child id is in first column
							string childID = (string)CIDRes[0];
							childIDList.Add(childID);
							CIDRes.MoveNext();
						}
						returnDict.Add(curParentID, childIDList);
						newLastAddedIDs.AddRange(childIDList);
					}
				}
				// Breadth-first: each pass queries only the children found in the previous pass.
				// With depth 3 the decrement before the loop leaves 2, so the root and its
				// children are queried, two passes in all. A depth of 0 or less never reaches zero
				// and the loop stops only when no new children appear.
				lastAddedIds = new List<string>(newLastAddedIDs);
			}
			return returnDict;
		}

		public virtual void BuildItemStructure(IDictionary res, XmlElement parentItem, IDictionary IDDependencies, int depth, List<string> expandedIdList)
		{
			// Each recursive call lowers depth by one; at zero the children stay as plain id text
			// instead of nested items.
			string parentId = Xml.GetNotEmptyId(parentItem);
			Dictionary<string, List<string>> IdsDependecies = (Dictionary<string, List<string>>)IDDependencies;
			Dictionary<string, XmlElement> result = (Dictionary<string, XmlElement>)res;

			depth--;
			// Ids are added for the whole walk and never removed, so an item already expanded
			// anywhere in the tree, not only on the current path, is left as id text the next time
			// it appears; this also stops cycles.
			expandedIdList.Add(parentId);
			List<string> childIDList = null;

			if (IdsDependecies.TryGetValue(parentId, out childIDList))
			{
				// The XPath is built from the item type name and the repeat property name, so both
				// must be valid XPath name steps.
				System.Xml.XmlNodeList childList = parentItem.SelectNodes("Relationships/Item[@type='" + RepeatItemType.Name + "']/" + RepeatPropertyName);
				//cycle by child elements
				foreach (XmlNode curChildElem in childList)
				{
					string curChildID = curChildElem.InnerText;
					//check if id existis in dependcies
					//if id is id of simple type, it won't be in dependencies
					if (childIDList.Contains(curChildID))
					{
						XmlElement childItem = null;
						//check if child element has been created. we expect that parent is expandable, expanding could stop due to depth
						if (result.TryGetValue(curChildID, out childItem) && depth != 0 && !expandedIdList.Contains(curChildID))
						{
							//if id is not there, id can be a circular reference, becacuse it has been added to childIDList
							//get copy of cache item
							childItem = (XmlElement)childItem.CloneNode(true);
							//just wipe text
							curChildElem.ReplaceChild(childItem, curChildElem.FirstChild);
							// The shared depth and expandedIdList are passed down, so siblings see
							// what deeper calls already expanded.
							BuildItemStructure(res, childItem, IDDependencies, depth, expandedIdList);
						}
					}
				}
			}
		}

		public virtual List<string> GetFlatIDListOfItemDependencies(IDictionary itemDependencies)
		{
			//start with rootID a) always exists b) has no childs, but might have references
			List<string> returnList = new List<string>();
			// The root is listed first even when it has no children, so the fetch query always
			// returns it for the tree to start from.
			returnList.Add(RootItemID);

			Dictionary<string, List<string>> itemDependenciesDict = (Dictionary<string, List<string>>)itemDependencies;
          
			foreach (KeyValuePair<string, List<string>> curParentItem in itemDependenciesDict)
			{
				returnList.AddRange(curParentItem.Value);
			}

			// Distinct keeps first occurrences in order, so the root stays first and an item under
			// several parents is fetched once.
			returnList = returnList.Distinct().Select((id) => { return id; }).ToList();
			return returnList;
		}
	}

	/// <summary>
	///	LegacyGetItemRepeatConfigStrategy is used for all generations except 1st
	/// </summary>
	internal class LegacyGetItemRepeatConfigStrategy : BaseGetItemRepeatConfigStrategy
	{
		internal LegacyGetItemRepeatConfigStrategy(IXml xml, ICache cache, IDatabase database, IGetItemProxy getItem,
			XmlElement itemDom, string rootItemId, ItemTypeInfo rootItemType, string repeatPropertyName,
			ItemTypeInfo repeatItemType, int repeatTimes)
			: base(xml, cache, database, getItem, itemDom, rootItemId, rootItemType, repeatPropertyName, repeatItemType, repeatTimes)
		{ }

		/// <summary>
		/// returns query with single parameter- parent ID
		/// </summary>
		/// <returns></returns>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811")]
		public override InnovatorDBCommand GetChildItemQuery()
		{
			// Reads the child id straight from the repeat relationship column, so as-saved ids are
			// used with no generation resolution; null values are dropped.
			string getChildItemQueryTemplate = "SELECT {0} FROM {1} WHERE source_id = @parentID AND {0} IS NOT NULL";
			string childInstanceTableName = Db.InnDatabase.GetTableName(RepeatItemType.Instance_data);
			getChildItemQueryTemplate = string.Format(System.Globalization.CultureInfo.InvariantCulture, getChildItemQueryTemplate,
				SafeRepeatPropertyName,
				childInstanceTableName);

			InnovatorDBCommandParameter dbCommParm = new InnovatorDBCommandParameter("@parentID", InnovatorDataType.item_);

			return Db.InnDatabase.CreateCommand(getChildItemQueryTemplate, dbCommParm);
		}

		public override XmlDocument GetGetItemQueryTemplate(List<string> idList)
		{
			//we will use GetItemConfig for all repeat relations, as we don't need to do anything with querys
			//I need to clone current element and create new document and select elments
			XmlDocument queryDom = XML.CreateNewXMLDocument();
			// The request element is imported into a new document so the query can be changed
			// without touching the caller's request.
			queryDom.AppendChild(queryDom.ImportNode(ItemElement.CloneNode(true), true));
			//set id list attribute and remove id attribute
			queryDom.DocumentElement.SetAttribute("idlist", string.Join(",", idList));
			// The id attribute is removed so idlist selects the whole set instead of only the
			// root.
			queryDom.DocumentElement.RemoveAttribute("id");
			return queryDom;
		}
	}

	/// <summary>
	///	AsSavedGetItemRepeatConfigStrategy is used for 1st generation as saved. uses LegacyGetItemRepeatConfigStrategy to get dependencies dictionary since there is no difference for AsSaved resolution
	/// </summary>
	internal class AsSavedGetItemRepeatConfigStrategy : LegacyGetItemRepeatConfigStrategy
	{
		internal AsSavedGetItemRepeatConfigStrategy(IXml xml, ICache cache, IDatabase database, IGetItemProxy getItem,
			XmlElement itemDom, string rootItemId, ItemTypeInfo rootItemType, string repeatPropertyName,
			ItemTypeInfo repeatItemType, int repeatTimes)
			: base(xml, cache, database, getItem, itemDom, rootItemId, rootItemType, repeatPropertyName, repeatItemType, repeatTimes)
		{ }

		/// <summary>
        /// ( 
		///		id == id1
		///		and item@.id in id1.(all repeat relations)
		///		and item@.id in (all id's)
		///	)
		///OR
		///	(id in (all id's))
        /// </summary>
        /// <param name="idList"></param>
        /// <returns></returns>
		public override XmlDocument GetGetItemQueryTemplate(List<string> idList)
		{
			XmlDocument queryDom = XML.CreateNewXMLDocument();
			queryDom.AppendChild(queryDom.ImportNode(ItemElement.CloneNode(true), true));
			//remove id attribute
			queryDom.DocumentElement.RemoveAttribute("id");

			// Repeat configuration nested under the request item is detected here; only then is
			// the OR branch built.
			XmlNode rootItemRelships = queryDom.SelectSingleNode(string.Format(System.Globalization.CultureInfo.InvariantCulture, "Item/Relationships/Item/{0}/Item", RepeatPropertyName));
			if (rootItemRelships != null)
			{
				//we do have repeating relation on rootItemNode;
				XmlElement orNode = queryDom.CreateElement("OR");
				// The OR branch either matches the root id or, through the AND branch, ids in the
				// list that also satisfy the copied repeat relationship criteria.
				XML.SetItemProperty(orNode, "id", RootItemID);
				XmlElement andNodeIn = queryDom.CreateElement("AND");
				orNode.AppendChild(andNodeIn);
				XML.SetItemProperty(andNodeIn, "id", string.Join(",", idList));
				Xml.SetItemPropertyAttribute(andNodeIn, "id", "condition", "in");
				for (int i = 0; i <= rootItemRelships.ChildNodes.Count - 1; i++)
				{
					// The child criteria are copied into the AND branch so list items are filtered
					// the same way as the root's relationships.
					andNodeIn.AppendChild(rootItemRelships.ChildNodes[i].CloneNode(true));
				}
				queryDom.DocumentElement.AppendChild(orNode);
                //generation like "%" to match every generation
                XML.SetItemProperty(queryDom.DocumentElement, "generation", "%");
                Xml.SetItemPropertyAttribute(queryDom.DocumentElement, "generation", "condition", "like");
			}
			else
			{
				// Without nested criteria the query simply selects every id in the flat list.
				XML.SetItemProperty(queryDom.DocumentElement, "id", string.Join(",", idList));
				Xml.SetItemPropertyAttribute(queryDom.DocumentElement, "id", "condition", "in");
			}
			return queryDom;
		}
	}

	/// <summary>
	///	CurrentGetItemRepeatConfigStrategy is used for 1st generation as current. uses LegacyGetItemRepeatConfigStrategy to get dependencies dictionary since there is no difference for AsSaved resolution
	/// </summary>
	internal class CurrentGetItemRepeatConfigStrategy : AsSavedGetItemRepeatConfigStrategy
	{
		internal CurrentGetItemRepeatConfigStrategy(IXml xml, ICache cache, IDatabase database, IGetItemProxy getItem,
			XmlElement itemDom, string rootItemId, ItemTypeInfo rootItemType, string repeatPropertyName,
			ItemTypeInfo repeatItemType, int repeatTimes)
			: base(xml, cache, database, getItem, itemDom, rootItemId, rootItemType, repeatPropertyName, repeatItemType, repeatTimes)
		{ }

		/// <summary>
		/// returns query with single parameter- parent ID
		/// </summary>
		/// <returns></returns>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811")]
		public override InnovatorDBCommand GetChildItemQuery()
		{
			// Each row pairs the as-saved child id taken from the relationship with the id of the
			// current generation of the same config; the parent id matches the relationship
			// source.
			string getChildItemQueryTemplate = @"SELECT distinct assavedItem.id, currentItem.id FROM {0}/*[CAD]*/ currentItem INNER JOIN {0}/*[CAD]*/ assavedItem ON assavedItem.id in 
			( 
				SELECT distinct assavedItem.id id FROM {0}/*[CAD]*/ assavedItem 
				INNER JOIN {1}/*[CAD_STRUCTURE]*/ repeatRelship ON repeatRelship.SOURCE_ID = @parentID 
				WHERE assavedItem.id = repeatRelship.{2}
			) WHERE   currentItem.CONFIG_ID = assavedItem.CONFIG_ID   AND   currentItem.IS_CURRENT = '1' ";

			string rootInstanceTableName = Db.InnDatabase.GetTableName(RootItemType.Instance_data);
			string childInstanceTableName = Db.InnDatabase.GetTableName(RepeatItemType.Instance_data);
			getChildItemQueryTemplate = string.Format(System.Globalization.CultureInfo.InvariantCulture, getChildItemQueryTemplate,
				rootInstanceTableName,
				childInstanceTableName,
				SafeRepeatPropertyName);

			InnovatorDBCommandParameter dbCommParm = new InnovatorDBCommandParameter("@parentID", InnovatorDataType.item_);

			return Db.InnDatabase.CreateCommand(getChildItemQueryTemplate, dbCommParm);
		}

		/// <summary>
		/// returns ids graph based on relations        
		/// </summary>
		/// <returns>dictionary of ids dependencies
		/// dictionary of id, dependent ids</returns>
		public override IDictionary GetDictionaryOfItemDependencies(int depth)
		{
			InnovatorDBCommand query = GetChildItemQuery();
			//return dictionary
			Dictionary<string, List<KeyValuePair<string, string>>> returnDict = new Dictionary<string, List<KeyValuePair<string, string>>>();
			//last obtained id list
			List<string> lastAddedIds = new List<string>();
			//to start cycle with rootID
			lastAddedIds.Add(RootItemID);

			//cycle by levels
			while (lastAddedIds.Count > 0)
			{
				//reset newLastAdded list
				List<string> newLastAddedIDs = new List<string>();

				//cycle by id
				for (int curParentIDPos = 0; curParentIDPos <= lastAddedIds.Count - 1; curParentIDPos++)
				{
					string curParentID = lastAddedIds[curParentIDPos];
					List<KeyValuePair<string, string>> childIDList = null;
					//if not found in cache - collect child ids 
					if (!returnDict.TryGetValue(curParentID, out childIDList))
					{
						childIDList = new List<KeyValuePair<string, string>>();

						// The parameter receives the current id of the parent, because the next
						// level queues current ids, not as-saved ones.
						query.Parameters[0].Value = curParentID;
						InnovatorDataSet CIDRes = InnovatorDatabase.ExecuteSelectCommand(query);
						//cycle by ids
						for (int curChildIDPos = 0; curChildIDPos <= CIDRes.RowsNumber - 1; curChildIDPos++)
						{
							//child id is in first column
							string childIDAssaved = (string)CIDRes[0];
							string childIDCurrent = (string)CIDRes[1];
							childIDList.Add(new KeyValuePair<string, string>(childIDAssaved, childIDCurrent));
							// Only the resolved id is queued, so the next level expands the
							// resolved items.
							newLastAddedIDs.Add(childIDCurrent);
							CIDRes.MoveNext();
						}
						returnDict.Add(curParentID, childIDList);
					}
				}
				lastAddedIds = new List<string>(newLastAddedIDs);
				// Depth is lowered after each pass here, so depth N runs N passes; a depth of 0 or
				// less never reaches zero and runs until no new children appear.
				depth--;
				if (depth == 0)
					break;
			}
			return returnDict;
		}

		/// <summary>
		/// returns resolved child id from child list by as saved child ID
		/// </summary>
		/// <param name="assavedId"></param>
		/// <param name="childIDList"></param>
		/// <returns>null if childID not found</returns>
		private static string GetCurrentChildIdFromAssaved(string assavedId, List<KeyValuePair<string, string>> childIDList)
		{
			// Ordinal comparison of the as-saved id; the first matching pair wins, and null means
			// the child is not in the dependencies.
			for (int curRelPos = 0; curRelPos <= childIDList.Count - 1; curRelPos++)
			{
				KeyValuePair<string, string> curRel = childIDList[curRelPos];
				if (String.CompareOrdinal(curRel.Key, assavedId) == 0)
				{
					return childIDList[curRelPos].Value;
				}
			}
			return null;
		}

		public override void BuildItemStructure(IDictionary res, XmlElement parentItem, IDictionary IDDependencies, int depth, List<string> expandedIdList)
		{
			string parentId = Xml.GetNotEmptyId(parentItem);
			Dictionary<string, List<KeyValuePair<string, string>>> IdsDependencies = (Dictionary<string, List<KeyValuePair<string, string>>>)IDDependencies;
			Dictionary<string, XmlElement> result = (Dictionary<string, XmlElement>)res;

			//deduct one level because level 0 means document root element
			//each next level ID passed in root doc are level 1 (FOR etadpm only)
			depth--;
			expandedIdList.Add(parentId);
			List<KeyValuePair<string, string>> childIDList = null;

			//we expect to have expandable node and it will be there
			if (IdsDependencies.TryGetValue(parentId, out childIDList))
			{
				System.Xml.XmlNodeList childList = parentItem.SelectNodes("Relationships/Item[@type='" + RepeatItemType.Name + "']/" + RepeatPropertyName);
				//cycle by child elements
				foreach (XmlNode curChildElem in childList)
				{
					string curChildAssavedID = curChildElem.InnerText;
					//check if id existis in dependcies
					//if id is id of simple type, it won't be in dependencies
					string curChildCurrentID = GetCurrentChildIdFromAssaved(curChildAssavedID, childIDList);
					// A child with no resolved id, such as one of another type, keeps its original
					// text.
					if (!string.IsNullOrEmpty(curChildCurrentID))
					{
						XmlElement childItem = null;
						//check if child element has been created. we expect that parent is expandable, expanding could stop due to depth
						if (result.TryGetValue(curChildCurrentID, out childItem) && depth != 0 && !expandedIdList.Contains(curChildCurrentID))
						{
							//if id is not there, id can be a circular reference, becacuse it has been added to childIDList
							//get copy of cache item
							childItem = (XmlElement)childItem.CloneNode(true);
							//just wipe text
							curChildElem.ReplaceChild(childItem, curChildElem.FirstChild);
							BuildItemStructure(res, childItem, IDDependencies, depth, expandedIdList);
						}
						else
						{
							// When not expanded, the as-saved id text is still replaced by the
							// resolved id, so the output always refers to resolved generations.
							curChildElem.InnerText = curChildCurrentID;
						}
					}
				}
			}
		}

		public override List<string> GetFlatIDListOfItemDependencies(IDictionary itemDependencies)
		{
			//start with rootID a) always exists b) has no childs, but might have references
			List<string> returnList = new List<string>();
			returnList.Add(RootItemID);

			Dictionary<string, List<KeyValuePair<string, string>>> itemDependenciesDict = (Dictionary<string, List<KeyValuePair<string, string>>>)itemDependencies;
			foreach (KeyValuePair<string, List<KeyValuePair<string, string>>> curParentItem in itemDependenciesDict)
			{
				//cycle by child list
				foreach (KeyValuePair<string, string> curChild in curParentItem.Value)
				{
					// Only resolved ids are fetched; as-saved ids serve only as lookup keys while
					// the tree is built.
					returnList.Add(curChild.Value);
				}
			}

			returnList = returnList.Distinct().Select((id) => { return id; }).ToList();
			return returnList;
		}
	}

	/// <summary>
	///	ReleasedGetItemRepeatConfigStrategy is used for 1st generation as released. uses LegacyGetItemRepeatConfigStrategy to get dependencies dictionary since there is no difference for AsSaved resolution
	/// </summary>
	internal class ReleasedGetItemRepeatConfigStrategy : CurrentGetItemRepeatConfigStrategy
	{
		internal ReleasedGetItemRepeatConfigStrategy(IXml xml, ICache cache, IDatabase database, IGetItemProxy getItem,
			XmlElement itemDom, string rootItemId, ItemTypeInfo rootItemType, string repeatPropertyName,
			ItemTypeInfo repeatItemType, int repeatTimes)
			: base(xml, cache, database, getItem, itemDom, rootItemId, rootItemType, repeatPropertyName, repeatItemType, repeatTimes)
		{ }

		/// <summary>
		/// returns query with single parameter- parent ID
		/// </summary>
		/// <returns></returns>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811")]
		public override InnovatorDBCommand GetChildItemQuery()
		{
			// Picks the highest released generation of each child config; when none is released,
			// the as-saved item itself is kept.
			string getChildItemQueryTemplate = @"SELECT distinct assavedItem.id, releasedItem.id FROM {0}/*[CAD]*/ releasedItem INNER JOIN {1}/*[CAD_STRUCTURE]*/ repeatRelship ON repeatRelship.SOURCE_ID = @parentID INNER JOIN {0}/*[CAD]*/ assavedItem ON assavedItem.id = repeatRelship.{2} 
			WHERE 
			releasedItem.CONFIG_ID = assavedItem.CONFIG_ID 
		AND 
		( 
			releasedItem.GENERATION = (SELECT MAX(GENERATION) FROM {0}/*[CAD]*/ WHERE CONFIG_ID = releasedItem.CONFIG_ID AND IS_RELEASED = '1') 
		OR 
		( 
			(SELECT MAX(GENERATION) FROM {0}/*[CAD]*/ WHERE CONFIG_ID = releasedItem.CONFIG_ID AND IS_RELEASED = '1') IS NULL 
		AND 
		releasedItem.ID = assavedItem.ID 
		) 
	) ";

			string rootInstanceTableName = Db.InnDatabase.GetTableName(RootItemType.Instance_data);
			string childInstanceTableName = Db.InnDatabase.GetTableName(RepeatItemType.Instance_data);
			getChildItemQueryTemplate = string.Format(System.Globalization.CultureInfo.InvariantCulture, getChildItemQueryTemplate,
				rootInstanceTableName,
				childInstanceTableName,
				SafeRepeatPropertyName);

			InnovatorDBCommandParameter dbCommParm = new InnovatorDBCommandParameter("@parentID", InnovatorDataType.item_);

			return Db.InnDatabase.CreateCommand(getChildItemQueryTemplate, dbCommParm);
		}
	}
}
