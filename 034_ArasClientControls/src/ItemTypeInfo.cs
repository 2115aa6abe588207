/*
 * Answers metadata questions about a named ItemType by querying the server through MyIomFactory
 * and caching each answer in static tables keyed by type name. All instances share these caches,
 * and the class is not partial and keeps the tables private, so nothing can remove an entry: a
 * name is queried at most once per process for each kind of answer, barring errors.
 * MyIomFactory.Init must have run before the first uncached lookup. Server errors become
 * InnovatorServerException, except where error code "0" is read as "no such item" or "no rows".
 * Property lists are cached unfiltered and filtered on every call.
 */
using System;
using System.Collections;
using System.Windows.Forms;

using System.Text.RegularExpressions;
using System.Globalization;

namespace Aras.Client.Controls
{
	internal class ItemTypeInfo
	{
		/// <summary>
		/// Each table maps a type name to one kind of answer (bool or array). A name stays cached
		/// for the life of the process once added.
		/// </summary>
		private static Hashtable isRelationshipTypeCache = new Hashtable();
		private static Hashtable isExistsCache = new Hashtable();
		private static Hashtable itemtypePropertiesCache = new Hashtable();
		private static Hashtable itemtypeRelationshipTypesCache = new Hashtable();
		private static Hashtable itemtypeRelatedTypesCache = new Hashtable();
		/// <summary>
		/// Each alternative is anchored at both ends and case is ignored, so "ID" matches but
		/// "my_id" does not.
		/// </summary>
		private static Regex systemProperties = new Regex("^classification$|^keyed_name$|^id$|^created_by_id$|^created_on$|^modified_by_id$|^modified_on$|^current_state$|^state$|^locked_by_id$|^is_current$|^major_rev$|^minor_rev$|^is_released$|^not_lockable$|^css$|^source_id$|^related_id$|^behavior$|^sort_order$|^config_id$|^new_version$|^generation$|^permission_id$|^managed_by_id$|^owned_by_id$|^history_id$|^itemtype$|^release_date$|^effective_date$|^superseded_date$",RegexOptions.IgnoreCase);
		internal static Regex notExpandedPTI = new Regex("^id$",RegexOptions.IgnoreCase);

		/// <summary>
		/// Stays null until the WSAction query first succeeds.
		/// </summary>
		private static ArrayList _itemtypeActions;

		protected string m_innovatorTypeName;

		public ItemTypeInfo(string innovatorTypeName)
		{
			m_innovatorTypeName = innovatorTypeName;
		}

		public bool IsRelationshipType
		{
			get
			{
				// A failed query throws before the table is written, so the next call queries
				// again.
				if (!isRelationshipTypeCache.Contains(Name))
				{
					Aras.IOM.Item itemTypeItem = MyIomFactory.CreateItem("ItemType", "get");
					itemTypeItem.setAttribute("select", "is_relationship");
					itemTypeItem.setProperty("name", Name);
					
					Aras.IOM.Item resultItem = itemTypeItem.apply();
					if (resultItem.isError())
					{
						throw new InnovatorServerException(resultItem.getErrorDetail());
					}
					// Only the exact value "1" counts as true; an empty or missing value caches
					// false.
					isRelationshipTypeCache[Name] = (resultItem.getProperty("is_relationship") == "1");
				}
				return (bool)isRelationshipTypeCache[Name];
			}
		}

		public bool IsExists
		{
			get
			{
				if (!isExistsCache.Contains(Name))
				{
					Aras.IOM.Item itemTypeItem = MyIomFactory.CreateItem("ItemType", "get");
					itemTypeItem.setAttribute("select", "id");
					itemTypeItem.setProperty("name", Name);

					Aras.IOM.Item resultItem = itemTypeItem.apply();
					if (resultItem.isError())
					{
						// Error code "0" is cached as "does not exist"; any other error throws and
						// leaves nothing cached.
						if (resultItem.getErrorCode() == "0")
						{
							isExistsCache[Name] = false;
						}
						else
						{
							throw new InnovatorServerException(resultItem.getErrorDetail());
						}
					}
					else
					{
						isExistsCache[Name] = true;
					}
				}

				return (bool)isExistsCache[Name];
			}
		}

		public string Name
		{
			get { return m_innovatorTypeName; }
		}

		/// <summary>
		/// Searches with PropTypeFilter.All, so on a relationship type source_id is never found.
		/// The comparison is case-sensitive and returns the first match, or null.
		/// </summary>
		public PropertyInfo GetPropertyInfoByName(string name)
		{
			PropertyInfo[] items = GetItemTypeProperties(PropTypeFilter.All);
			for (int i = 0; i < items.Length; i++)
			{
				if (items[i].Name == name)
				{
					return items[i];
				}
			}
			return null;
		}

		public PropertyInfo[] GetItemTypeProperties(PropTypeFilter propTypeFilter)
		{
			PropertyInfo[] list;
			if (itemtypePropertiesCache.Contains(Name))
			{
				list = (PropertyInfo[])itemtypePropertiesCache[Name];
			}
			else
			{
				Aras.IOM.Item itemTypeItem = MyIomFactory.CreateItem("ItemType", "get");
				itemTypeItem.setAttribute("select", "id");
				itemTypeItem.setProperty("name", Name);
				Aras.IOM.Item propertyItem = MyIomFactory.CreateItem("Property", "get");
				// These are the fields PropertyInfo.IOM_FromItem reads, plus the id, which the
				// server returns anyway.
				propertyItem.setAttribute("select", "name,data_type,data_source");
				itemTypeItem.addRelationship(propertyItem);

				Aras.IOM.Item resultItem = itemTypeItem.apply();

				if (resultItem.isError())
				{
					throw new InnovatorServerException(resultItem.getErrorDetail());
				}

				Aras.IOM.Item properties = resultItem.getRelationships("Property");

				int propertyCount = properties.getItemCount();
				list = new PropertyInfo[propertyCount];

				for (int i = 0; i < propertyCount; i++)
				{
					Aras.IOM.Item property = properties.getItemByIndex(i);
					list[i] = PropertyInfo.IOM_FromItem(property);
				}
				// The full list is cached, so every filter value is served from one query.
				itemtypePropertiesCache[Name] = list;
			}

			ArrayList filteredList = new ArrayList(0);
			for (int i = 0; i < list.Length; i++)
			{
				// source_id is dropped for every filter when this type is a relationship type. The
				// && evaluates only when a property is named source_id, so IsRelationshipType runs
				// a query only then.
				if (!((list[i].Name == "source_id") && this.IsRelationshipType))
				{
					if (propTypeFilter == PropTypeFilter.All)
					{
						filteredList.Add(list[i]);
					}
					else if (propTypeFilter == PropTypeFilter.System)
					{
						if ((systemProperties.IsMatch(list[i].Name)))
						{
							filteredList.Add(list[i]);
						}
					}
					else if ((propTypeFilter == PropTypeFilter.NonSystem) && !(systemProperties.IsMatch(list[i].Name)))
					{
						filteredList.Add(list[i]);
					}
				}
			}
			// The array is new on each call, but the PropertyInfo objects are the cached ones, so
			// setting DataSource on one changes what later calls return.
			return (PropertyInfo[])filteredList.ToArray(typeof(PropertyInfo));
		}

		/// <summary>
		/// Finds the RelationshipTypes whose source is this ItemType. Each result is wrapped by
		/// IOM_FromItem and named after the relationship type itself.
		/// </summary>
		public ItemTypeInfo[] GetRelationshipTypes()
		{
			ItemTypeInfo[] list;
			if (itemtypeRelationshipTypesCache.Contains(Name))
			{
				list = (ItemTypeInfo[])itemtypeRelationshipTypesCache[Name];
			}
			else
			{
				Aras.IOM.Item relationshipTypeItem = MyIomFactory.CreateItem("RelationshipType", "get");
				relationshipTypeItem.setAttribute("select", "name");
				Aras.IOM.Item itemTypeItem = MyIomFactory.CreateItem("ItemType", "get");
				itemTypeItem.setProperty("name", Name);
				// The source is matched by the nested ItemType's name, not by an id.
				relationshipTypeItem.setPropertyItem("source_id", itemTypeItem);
				
				Aras.IOM.Item resultItem = relationshipTypeItem.apply();
				if (resultItem.isError())
				{
					if (resultItem.getErrorCode() != "0")
					{
						throw new InnovatorServerException(resultItem.getErrorDetail());
					}
					else
					{
						// An empty array is cached too, so a type with no relationships is not
						// queried again.
						list = new ItemTypeInfo[0];
					}
				}
				else
				{

					int recordCount = resultItem.getItemCount();
					list = new ItemTypeInfo[recordCount];

					for (int i = 0; i < recordCount; i++)
					{
						Aras.IOM.Item relationshipType = resultItem.getItemByIndex(i);
						list[i] = ItemTypeInfo.IOM_FromItem(relationshipType);
					}
				}
				// The same cached array goes to every caller, so changing its elements changes
				// later results.
				itemtypeRelationshipTypesCache[Name] = list;
			}
			return list;
		}

		/// <summary>
		/// Here Name is taken as a RelationshipType name, and the result is the ItemType its
		/// related_id points to. Entries without a related item are left out, so the array may be
		/// shorter than the row count.
		/// </summary>
		public ItemTypeInfo[] GetRelatedTypes()
		{
			ItemTypeInfo[] list;
			if (itemtypeRelatedTypesCache.Contains(Name))
			{
				list = (ItemTypeInfo[])itemtypeRelatedTypesCache[Name];
			}
			else
			{
				Aras.IOM.Item relationshipTypeItem = MyIomFactory.CreateItem("RelationshipType", "get");
				relationshipTypeItem.setAttribute("select", "related_id(name)");
				relationshipTypeItem.setProperty("name", Name);

				Aras.IOM.Item resultItem = relationshipTypeItem.apply();
				if (resultItem.isError())
				{
					if (resultItem.getErrorCode() != "0")
					{
						throw new InnovatorServerException(resultItem.getErrorDetail());
					}
					else
					{
						list = new ItemTypeInfo[0];
					}
				}
				else
				{

					int recordCount = resultItem.getItemCount();
					ArrayList itemTypeInfoList = new ArrayList();

					for (int i = 0; i < recordCount; i++)
					{
						ItemTypeInfo itemTypeInfo;
						Aras.IOM.Item relationshipType = resultItem.getItemByIndex(i);
						itemTypeInfo = ItemTypeInfo.IOM_FromRelatedItem(relationshipType);
						// A null result means related_id came back without an item to read.
						if (itemTypeInfo != null)
						{
							itemTypeInfoList.Add(itemTypeInfo);
						}
					}
					list = (ItemTypeInfo[])itemTypeInfoList.ToArray(typeof(ItemTypeInfo));
				}
				itemtypeRelatedTypesCache[Name] = list;
			}
			return list;
		}

		/// <summary>
		/// Compares action names case-insensitively using invariant upper-casing. For example,
		/// "promote" matches an action named "Promote". The name must not be null, because ToUpper
		/// is called on it.
		/// </summary>
		public static bool IsActionsInWSList(string name)
		{
			ActionInfo[] actionInfoList = ItemTypeInfo.GetItemTypeActions();
			name = name.ToUpper(CultureInfo.InvariantCulture);
			for (int i = 0; i < actionInfoList.Length; i++)
			{
				if (actionInfoList[i].Name.ToUpper(CultureInfo.InvariantCulture) == name)
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Loads the values of the WSAction list once per process. If the query throws, nothing
		/// is cached, so the next call runs the query again.
		/// </summary>
		public static ActionInfo[] GetItemTypeActions()
		{
			if (_itemtypeActions == null)
			{
				ArrayList actions = new ArrayList(0);
				Aras.IOM.Item listItem = MyIomFactory.CreateItem("List", "get");
				listItem.setProperty("name", "WSAction");

				Aras.IOM.Item valueItem = MyIomFactory.CreateItem("Value", "get");
				valueItem.setAttribute("select", "label,value");
				listItem.addRelationship(valueItem);

				Aras.IOM.Item resultItem = listItem.apply();
				if (resultItem.isError())
				{
					throw new InnovatorServerException(resultItem.getErrorDetail());
				}
				Aras.IOM.Item values = resultItem.getRelationships("Value");

				for (int i = 0; i < values.getItemCount(); i++)
				{
					ActionInfo actionInfo = ActionInfo.IOM_FromItem(values.getItemByIndex(i));						
					// The comparison is exact and case-sensitive, so only a label of exactly
					// "Custom" is left out.
					if (actionInfo.Label != "Custom")
					{
						actions.Add(actionInfo);
					}
				}
				_itemtypeActions = actions;
			}
			// A new array on each call, so callers cannot alter the cached list.
			return (ActionInfo[])_itemtypeActions.ToArray(typeof(ActionInfo));
		}







		/// <summary>
		/// Accepts both ItemType and RelationshipType items, and keeps only the name. Every other
		/// check throws before an instance is built.
		/// </summary>
		public static ItemTypeInfo IOM_FromItem(Aras.IOM.Item itemType)
		{
			if (itemType == null)
			{
				throw new ArgumentNullException("itemType");
			}
			else if (itemType.isError())
			{
				throw new ArgumentException("Must be valid ItemType", "itemType");
			}
			else if ((itemType.getType() != "ItemType") && (itemType.getType() != "RelationshipType"))
			{
				throw new ArgumentException("Must be ItemType", "itemType");
			}
			ItemTypeInfo itemTypeInfo = new ItemTypeInfo(itemType.getProperty("name"));
			return itemTypeInfo;
		}


		private static ItemTypeInfo IOM_FromRelatedItem(Aras.IOM.Item relationshipType)
		{
			if (relationshipType == null)
			{
				throw new ArgumentNullException("relationshipType");
			}
			else if (relationshipType.isError())
			{
				throw new ArgumentException("Must be valid RelationshipType", "relationshipType");
			}
			else if (relationshipType.getType() != "RelationshipType")
			{
				throw new ArgumentException("Must be RelationshipType", "relationshipType");
			}
			ItemTypeInfo itemTypeInfo = null;
			// The related ItemType must have come back as a nested item, as selected by
			// "related_id(name)", for getPropertyItem to find it.
			Aras.IOM.Item relatedItemType = relationshipType.getPropertyItem("related_id");
			if (relatedItemType != null)
			{
				itemTypeInfo = ItemTypeInfo.IOM_FromItem(relatedItemType);
			}
			return itemTypeInfo;
		}


	}
}
