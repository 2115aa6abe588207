/*
 * Builds a tree of items from the database, starting at one root item and following its
 * relationship types level by level, and returns it as the text from StructureItem.ToString(true).
 * It can also build a second tree and compare the two. GetItemTree loads the root by id, and
 * GetItemTreeRecursive then issues one query per relationship type and related item type for all
 * parents of a level at once, splits the rows by source_id and attaches them to every parent with
 * that id. The public dictionaries, keyed by item type or relationship type name, narrow which
 * extra columns, relationship types and polymorphic member types are selected.
 * GetItemsInfoFromDatabase builds each SQL query and adds a permission filter to it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Text;
using System.Xml;

using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	public class StructureBrowser : CCProxy
	{
		/// <summary>
		/// Columns put into every query ahead of any configured extras; "id" and "keyed_name" are
		/// also used for grouping and ordering.
		/// </summary>
		internal static readonly string[] RequiredPropertiesToSelect = new string[] { "id", "config_id", "generation", "keyed_name", "major_rev" };
		/// <summary>
		/// Extra item columns to select, keyed by item type name; they are appended after the
		/// required columns.
		/// </summary>
		public Dictionary<string, string[]> itemPropertiesToSelect = new Dictionary<string, string[]>();
		/// <summary>
		/// Extra relationship columns to select, keyed by relationship type name; they are read
		/// from the relationship table.
		/// </summary>
		public Dictionary<string, string[]> relshipPropertiesToSelect = new Dictionary<string, string[]>();
		/// <summary>
		/// Relationship type names to follow, keyed by the parent's item type name; with no entry,
		/// every relationship type that has a related item type is followed.
		/// </summary>
		public Dictionary<string, string[]> itemTypeRelshipsToSelect = new Dictionary<string, string[]>();
		/// <summary>
		/// Allowed member item type names, keyed by polymorphic item type name; with no entry, all
		/// members are queried.
		/// </summary>
		public Dictionary<string, string[]> polyItemSourcesToSelect = new Dictionary<string, string[]>();

		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		public StructureBrowser(ref CallContext callContext) : base(callContext) { }
		/// <summary>
		/// Factory used for the root and for every child node; an override can return a derived
		/// StructureItem built from the current row of rs.
		/// </summary>
		public virtual StructureItem GetNewStructureItem(string itemTypeName, InnovatorDataSet rs)
		{
			return new StructureItem(rs);
		}
		public virtual string GetItemsForStructureBrowser(string itemTypeName, string itemId, string compareToItemTypeName, string compareToId,
																											int levelsToSelect)
		{
			StructureItem srcItemTree = GetItemTree(itemTypeName, itemId, levelsToSelect);
			if (!string.IsNullOrEmpty(compareToId))
			{
				if (string.IsNullOrEmpty(compareToItemTypeName))
					compareToItemTypeName = itemTypeName;
				// The comparison item is first loaded at depth 0, only its root, so the roots can
				// be compared before a full second tree is read.
				StructureItem cmpItemTree = GetItemTree(compareToItemTypeName, compareToId, 0);
				// When the root comparison returns 1, the source tree's text is returned twice in
				// place of source plus comparison, and the comparison tree is never loaded below
				// its root.
				if (srcItemTree.CompareTo(cmpItemTree)==1)
				{
					string res = srcItemTree.ToString(true);
					return res + res;
				}

				// Otherwise the comparison tree is reloaded at full depth and compared including
				// children.
				cmpItemTree = GetItemTree(compareToItemTypeName, compareToId, levelsToSelect);
				srcItemTree.CompareTo(cmpItemTree, true);
				// The root colors are set after the comparison, so any color it gave the two roots
				// is replaced by ColorsEqual.
				srcItemTree.TextColor = StructureItem.ColorsEqual;
				cmpItemTree.TextColor = StructureItem.ColorsEqual;
				return srcItemTree.ToString(true) + cmpItemTree.ToString(true);
			}
			return srcItemTree.ToString(true);
		}

		public string GetItemStructure(string itemTypeName, string itemId, int levelsToSelect)
		{
			return GetItemTree(itemTypeName, itemId, levelsToSelect).ToString(true);
		}

		public virtual string CompareItems(string itemTypeName, string itemId, string compareToItemTypeName, string compareToId,
																											int levelsToSelect)
		{
			return GetItemsForStructureBrowser(itemTypeName, itemId, compareToItemTypeName, compareToId, levelsToSelect);
		}
		public virtual StructureItem GetItemTree(string itemTypeName, string itemId, int levelsToSelect)
		{
			Utilities.IsIdValid(itemId, true);
			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.ByName, itemTypeName);

			// With no relationship type, the query selects the single item whose id is itemId.
			var rs = this.GetItemsInfoFromDatabase(itemType, null, new string[] { itemId });
			if (rs.Eof)
			{
				throw ItemNotFoundException.Create(CCO.ErrorLookup, new FailedItemDetails(itemTypeName, CriteriaType.ByID, itemId));
			}

			StructureItem rootItem = GetNewStructureItem(itemTypeName, rs);
			rootItem.ItemTypeName = itemTypeName;
			rootItem.ItemTypeLabel = itemType.Label;
			rootItem.Icon = itemType.Open_icon;
			// Loaded is false only at depth 0, where no children are fetched; a negative depth
			// marks the root loaded and, because the recursion only stops at exactly 0, expands
			// without a depth limit.
			rootItem.Loaded = (levelsToSelect != 0);

			GetItemTreeRecursive(new StructureItem[] { rootItem }, itemType, levelsToSelect);

			return rootItem;
		}

		/// <summary>
		/// Returns a Structure of children items for the given items of a specific item type.
		/// </summary>
		/// <param name="parentItems">An array of parent items (must be of the same item type).</param>
		/// <param name="parentItemType">the type of the parent items.</param>
		/// <param name="levelsToSelect">The number of levels/depth to select.</param>
		protected virtual void GetItemTreeRecursive(StructureItem[] parentItems, ItemTypeInfo parentItemType, int levelsToSelect)
		{
			if (parentItems == null)
			{
				throw new ArgumentNullException("parentItems");
			}
			if (parentItemType == null)
			{
				throw new ArgumentNullException("parentItemType");
			}
			// Stops at depth 0 or with no parents; with a negative depth, descent also ends when a
			// level yields no new children, since repeated ancestors are not expanded.
			if (levelsToSelect == 0 || parentItems.Length == 0)
			{
				return;
			}
			// Children are marked loaded only when they will be expanded themselves: depth 1 gives
			// false, because the next call gets 0 and returns at once.
			bool loaded = levelsToSelect > 1 || levelsToSelect < 0;

			// Groups parents by id, because one item can appear under several parents; the query
			// then uses each id once and the results are attached to all parents sharing it.
			Dictionary<string, List<StructureItem>> childParentsRelations = new Dictionary<string, List<StructureItem>>(parentItems.Length);
			List<StructureItem> parentList = null;
			for (int i = 0; i <= parentItems.Length - 1; i++)
			{
				StructureItem parentItem = parentItems[i];
				string pid = parentItem.Id;
				if (childParentsRelations.TryGetValue(pid, out parentList))
				{
					parentList.Add(parentItem);
				}
				else
				{
					parentList = new List<StructureItem>();
					parentList.Add(parentItem);
				}
				childParentsRelations[pid] = parentList;
			}
			string[] parentIDs = childParentsRelations.Keys.ToArray();

			string[] relTypesToSelect = null;
			// relTypesToSelect stays null when the item type has no entry, which means every
			// relationship type is followed.
			itemTypeRelshipsToSelect.TryGetValue(parentItemType.Name, out relTypesToSelect);

			RelTypesList relTypes = CCO.Cache.GetRelTypesListFromCache(parentItemType.Id, false);
			
			for (int i = 0; i <= relTypes.Count - 1; i++)
			{
				RelationshipTypeInfo relType = relTypes[i];
				if (!string.IsNullOrEmpty(relType.Related_id))
				{
					if (relTypesToSelect == null || Array.IndexOf(relTypesToSelect, relType.Name) != -1)
					{
						// A polymorphic related type expands to its member types; excluded members
						// come back as null and are skipped below.
						var childTypeIDsToCheck = GetRelatedItemTypeIDsToCheck(relType.Related_id);

						for (int j = 0; j <= childTypeIDsToCheck.Length - 1; j++)
						{
							string childTypeId = childTypeIDsToCheck[j];
							if (!string.IsNullOrEmpty(childTypeId))
							{
								ItemTypeInfo childItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.ByID, childTypeId);
								string relationshipTypeName = relType.Name;
								var relationshipItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.ByName, relationshipTypeName);
								// One query returns the children of all distinct parent ids for
								// this relationship type and child type.
								InnovatorDataSet rs = this.GetItemsInfoFromDatabase(childItemType, relationshipItemType, parentIDs);
								if (!rs.Eof)
								{
									List<StructureItem> childParentsList = new List<StructureItem>();
									StructureItem[] childItems = new StructureItem[rs.RowsNumber];
									string parentId = string.Empty;
									string childParentId = null;
									int sublistBegin = 0;
									StructureItem[] childParentRelations = null;
									// Rows arrive sorted by source_id when there are several
									// parents, so rows with equal source_id form one run; when
									// source_id changes, the finished run is attached to every
									// parent with that id. Example: source ids A, A, B give a run
									// of 2 attached at k = 2, and the last run of 3 - 2 = 1 is
									// attached after the loop.
									for (int k = 0; k <= rs.RowsNumber - 1; k++)
									{
										childParentId = Conversions.ToString(rs["source_id", null]);
										// The check on an empty parentId keeps the first row from
										// closing a run that has not started.
										if (!parentId.Equals(childParentId, StringComparison.OrdinalIgnoreCase)
											&& !string.IsNullOrEmpty(parentId))
										{
											int length = k - sublistBegin;
											childParentRelations = new StructureItem[length];
											for (int l = 0; l <= length - 1; l++)
											{
												childParentRelations[l] = childItems[sublistBegin + l];
											}
											childParentsList.AddRange(AddChildItemsToParentItems(childParentsRelations[parentId], childParentRelations));
											sublistBegin = k;
										}
										StructureItem si = GetNewStructureItem(childItemType.Name, rs);
										si.SourceId = childParentId;
										si.RelationshipTypeName = relationshipTypeName;
										si.ItemTypeName = childItemType.Name;
										si.ItemTypeLabel = childItemType.Label;
										si.Icon = childItemType.Open_icon;
										si.Loaded = loaded;
										parentId = childParentId;
										childItems[k] = si;
										rs.MoveNext();
									}
									// sublistBegin is still 0 only when every row shares one
									// source_id, so the whole array is that parent's run.
									if (sublistBegin > 0)
									{
										int length = rs.RowsNumber - sublistBegin;
										childParentRelations = new StructureItem[length];
										for (int l = 0; l <= length - 1; l++)
										{
											childParentRelations[l] = childItems[sublistBegin + l];
										}
									}
									else
									{
										childParentRelations = childItems;
									}
									childParentsList.AddRange(AddChildItemsToParentItems(childParentsRelations[parentId], childParentRelations));
									// Only children returned as not repeating an ancestor,
									// including clones made for duplicate parents, become the next
									// level's parents.
									childItems = childParentsList.ToArray();
									childParentsList.Clear();

									// The depth is decremented here; a negative depth stays
									// negative and never reaches 0.
									GetItemTreeRecursive(childItems, childItemType, levelsToSelect - 1);
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Attaches the same child run to each parent in parentItems: the first parent gets the
		/// original objects and each further parent gets clones, so no node ends up under two
		/// parents. Returns the children that do not repeat an id found on their parent's Parent
		/// chain; for two parents with equal ids and one child C, that is C and its clone.
		/// </summary>
		private static IEnumerable<StructureItem> AddChildItemsToParentItems(IList<StructureItem> parentItems, IList<StructureItem> childItems)
		{
			var notAdded = new List<StructureItem>();
			bool childItemsWasCloned = false;
			StructureItem childItemToAdd = null;
			bool childItemWasFound = false;

			for (int i = 0; i <= parentItems.Count - 1; i++)
			{
				StructureItem parentItem = parentItems[i];
				StructureItem[] items = new StructureItem[childItems.Count];
				for (int j = 0; j <= childItems.Count - 1; j++)
				{
					if (childItemsWasCloned)
					{
						childItemToAdd = (StructureItem) childItems[j].Clone();
					}
					else
					{
						childItemToAdd = childItems[j];
					}
					childItemWasFound = false;
					// Walks from the parent up through Parent links, comparing ids
					// case-insensitively, to detect self references and cycles.
					for (StructureItem currParent = parentItem; currParent != null; currParent = currParent.Parent)
					{
						if (String.Equals(childItemToAdd.Id, currParent.Id, StringComparison.OrdinalIgnoreCase))
						{
							childItemWasFound = true;
							break;
						}
					}
					if (childItemWasFound == true)
					{
						//we found the same object (nonlinear obj ref tree, cyclic or self reference parents)
						//just mark loaded true and dont add it as child item
						childItemToAdd.Loaded = true;
					}
					else
					{
						notAdded.Add(childItemToAdd);
					}
					items[j] = childItemToAdd;
				}
				if (items.Length == 1)
				{
					parentItem.Nodes.Add(items[0]);
				}
				else
				{
					parentItem.Nodes.AddRange(items);
				}

				// Set after the first parent, so only later parents receive clones.
				childItemsWasCloned = true;
			}

			return notAdded.ToArray();
		}

		/// <summary>
		/// Queries the database to retrieve information about source items and/or relationships.
		/// </summary>
		/// <param name="itemType">The type of the items to select.</param>
		/// <param name="relationshipItemType">The relationship type to select; if null, a single item is selected by its id.</param>
		/// <param name="sourceIds">The ids of the source items.</param>
		/// <returns>An InnovatorDataSet</returns>
		protected virtual InnovatorDataSet GetItemsInfoFromDatabase(ItemTypeInfo itemType, ItemTypeInfo relationshipItemType,
																																IList<string> sourceIds)
		{
			if (itemType == null)
			{
				throw new ArgumentNullException("itemType");
			}
			if (sourceIds == null)
			{
				throw new ArgumentNullException("sourceIds");
			}

			Cache cache = CCO.Cache;
			InnovatorDatabase database = CCO.DB.InnDatabase;
			// Table names come from the database object, not from the item type name directly.
			string itTable = database.GetTableName(itemType);
			var queryInfoSelectedColumns = new List<GetItemProxy.SelectedColumnInfo>();
			
			QueryDataInfo queryInfo = new QueryDataInfo(cache, CCO.Variables, database, itemType, queryInfoSelectedColumns);
			var parameters = queryInfo.DbCommandParameters;
			StringBuilder queryBuilder = new StringBuilder(" SELECT ");

			/*************** prepare select section **************/
			//"id" must always be selected
			//"config_id", "generation", "keyed_name", "major_rev" must always be selected
			string itemPropsClause = CombinePropsForSelect(RequiredPropertiesToSelect, "it_table");
			queryBuilder.Append(itemPropsClause);

			string[] currentPropsToSelect = null;
			// Configured extras are appended on a new line after a comma; an empty result adds
			// nothing.
			if (itemPropertiesToSelect.TryGetValue(itemType.Name, out currentPropsToSelect))
			{
				itemPropsClause = CombinePropsForSelect(currentPropsToSelect, "it_table");
				if (itemPropsClause.Length > 0)
				{
					queryBuilder.AppendLine(", ");
					queryBuilder.Append(itemPropsClause);
				}
			}

			if (relationshipItemType != null)
			{
				// Select relationship order
				queryBuilder.Append(", ");
				if (relshipPropertiesToSelect.TryGetValue(relationshipItemType.Name, out currentPropsToSelect))
				{
					itemPropsClause = CombinePropsForSelect(currentPropsToSelect, "rt_table");
					if (itemPropsClause.Length > 0)
					{
						queryBuilder.Append(itemPropsClause);
						queryBuilder.AppendLine(", ");
					}
				}
				// source_id is always the last selected column when relationships are queried;
				// GetItemTreeRecursive reads it to split rows by parent.
				queryBuilder.Append("rt_table.source_id source_id");
			}
			/*************** /prepare select section **************/

			/*************** prepare from section **************/
			queryBuilder.Append(" FROM ");
			queryBuilder.Append(itTable);
			queryBuilder.Append(" AS it_table");

			if (relationshipItemType != null)
			{
				// Move to the source items.
				string rtTable = database.GetTableName(relationshipItemType);

				// The source ids go into the command as a parameter criterion, and its SqlClause
				// becomes the filter text.
				ItemCriteria criteriaForSourceId = new ItemCriteria(CCO.ErrorLookup, "rt_table.source_id", sourceIds);
				parameters.Add(criteriaForSourceId);

				queryBuilder.Append(", ");
				queryBuilder.Append(rtTable);
				queryBuilder.Append(" AS rt_table");

				queryBuilder.Append(" WHERE ");
				queryBuilder.Append("it_table");
				queryBuilder.Append(".id = ");
				queryBuilder.Append("rt_table");
				queryBuilder.Append(".related_id");
				queryBuilder.Append(" AND ");
				queryBuilder.Append(criteriaForSourceId.SqlClause);
			}
			else
			{
				// In the single-item form only the first entry of sourceIds is used.
				queryBuilder.Append(" WHERE ");
				queryBuilder.Append("it_table");
				queryBuilder.Append(".id = "); 
				queryBuilder.Append("@id");
				parameters.Add("@id", InnovatorDataType.item_, sourceIds[0]);
			}
			/*************** /prepare from section **************/

			/*************** Permissions ***************/
			queryBuilder.Append(" AND ");
			// The permission clause is added to both query forms, so rows the user may not get or
			// discover are left out of the tree.
			queryBuilder.AppendLine(GeneratePermissionsCheckClause(database, cache, CCO.ErrorLookup, itemType, "it_table", queryInfo));

			/*************** ORDER BY ***************/
			queryBuilder.Append(" ORDER BY ");
			// Sorting by source_id is only needed with several source ids; it keeps each parent's
			// children adjacent, which the run splitting in GetItemTreeRecursive depends on.
			// Within a parent, children are ordered by keyed_name.
			if (relationshipItemType != null && sourceIds.Count > 1)
			{
				queryBuilder.Append("rt_table");
				queryBuilder.Append(".source_id, ");				
			}
			queryBuilder.Append("it_table");
			queryBuilder.Append(".keyed_name");

			return database.ExecuteSelectCommand(queryBuilder.ToString(), parameters);
		}
		
		/// <summary>
		/// Returns "(&lt;can-get criterion&gt; OR &lt;discover expression&gt; &gt; 0)", or
		/// "(&lt;discover expression&gt; &gt; 0)" when no allowed permission grants get, for the
		/// caller to AND into its WHERE clause.
		/// </summary>
		internal static string GeneratePermissionsCheckClause(IInnovatorDatabase innovatorDatabase, Cache cache, IErrorLookup errorLookup, ItemTypeInfo itemTypeInfo, string aliasForItemTable, QueryDataInfo queryDataInfo)
		{
			string canGetSqlClause = "";
			
			var permissionsList = cache.GetAllowedPermissionsListFromCache(itemTypeInfo.Id);
			var idPermissionsCanGet = permissionsList.GetAllowingCanGet();
			if (idPermissionsCanGet.Count > 0)
			{
				// only include the permissions that allow access
				var criteriaPermissionsWithCanGet = new ItemCriteria(errorLookup, aliasForItemTable + ".permission_id", idPermissionsCanGet);

				// The current parameter count is appended to the name so it differs from
				// parameters already in the command; with one existing parameter the name is
				// "@perms_having_can_get_1".
				criteriaPermissionsWithCanGet.ParamName = "@perms_having_can_get_" + queryDataInfo.DbCommandParameters.Count;
				queryDataInfo.DbCommandParameters.Add(criteriaPermissionsWithCanGet);
				canGetSqlClause = criteriaPermissionsWithCanGet.SqlClause;
			}

			string binaryOperationThatTestsEachItemForDiscovery = Permissions.GetDiscoverPermissionsClause2(cache, innovatorDatabase, itemTypeInfo, aliasForItemTable, queryDataInfo);
			
			string sqlClause = "(";
			if (!string.IsNullOrEmpty(canGetSqlClause))
			{
				sqlClause = sqlClause + canGetSqlClause + " OR ";
			}
			sqlClause = sqlClause + binaryOperationThatTestsEachItemForDiscovery + " > 0)";
			return sqlClause;
		}

		/// <summary>
		/// Aliases each column back to its own name: ["id", "config_id"] with "it_table" gives
		/// "it_table.id id, " plus a line break and "it_table.config_id config_id". A null or empty
		/// list, or an empty alias, yields "", which the callers treat as nothing to append.
		/// </summary>
		private static string CombinePropsForSelect(IList<string> propsArray, string tableAlias)
		{
			string resultProps = "";

			if (propsArray != null && propsArray.Count > 0 && !string.IsNullOrEmpty(tableAlias))
			{
				string[] _newArray = new string[propsArray.Count];
				for (int i = 0; i <= propsArray.Count - 1; i++)
				{
					string propName = propsArray[i];
					_newArray[i] = tableAlias + "." + propName + " " + propName;
				}
				resultProps = string.Join(", \r\n", _newArray);
			}
			return resultProps;
		}

		/// <summary>
		/// Checks for a polymorphic interface related id;
		/// returns the current itemTypeId if not
		/// </summary>
		/// <param name="itemTypeId">The item type Id to check.</param>
		[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "IDs")]
		protected virtual string[] GetRelatedItemTypeIDsToCheck(string itemTypeId)
		{
			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.ByID, itemTypeId);

			// A non-polymorphic type is returned as a one-element array holding its own id.
			if (itemType.Implementation_type != ImplementationType.Polymorphic)
			{
				return new string[] { itemTypeId };
			}

			// Entries are overwritten with null below, on a copy, so the cached item type keeps
			// its member list.
			string[] morphaeIDs = (string[])itemType.Morphae_related_ids.Clone();

			string[] polyItemTypes = null;
			if (!polyItemSourcesToSelect.TryGetValue(itemType.Name, out polyItemTypes))
			{
				return morphaeIDs;
			}

			for (int i = 0; i <= morphaeIDs.Length - 1; i++)
			{
				itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.ByID, morphaeIDs[i]);
				// Member types listed in polyItemSourcesToSelect are kept in the result, all
				// others are removed.
				if (Array.IndexOf(polyItemTypes, itemType.Name) == -1)
				{
					morphaeIDs[i] = null;
				}
			}

			// The array keeps the member count; removed members are null entries, which
			// GetItemTreeRecursive skips.
			return morphaeIDs;
		}

		#region Methods for backward compatible
		[Obsolete("Use GetItemStructure instead.", false)]
		public string GetStructureOfItem(string itemTypeName, string itemId, int levelsToSelect)
		{
			return GetItemStructure(itemTypeName, itemId, levelsToSelect);
		}

		[Obsolete("Use StructureItem.KeyedName instead.", false)]
		protected virtual string GetKeyedNameForItem(StructureItem si)
		{
			if (si == null)
			{
				throw new ArgumentNullException("si");
			}

			return si.Keyed_name;
		}

		/// <summary>
		/// Sets the StructureItem property based on its name.
		/// </summary>
		/// <param name="item">The StructureItem to alter.</param>
		/// <param name="propName">The name of the StructureItem property to change.</param>
		/// <param name="propValue">The new property value.</param>
		/// <param name="deep">This parameter is not used and is only here for backward compatibility.</param>
		[Obsolete("Use StructureItem.Id, StructureItem.Type, etc. instead.", false)]
		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		[SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "deep")]
		public void SetStructureItemProperty(ref StructureItem item, string propName, string propValue, bool deep)
		{
			if (item == null)
			{
				throw new ArgumentNullException("item");
			}

			// Each recognized name sets one StructureItem property; any other name leaves the item
			// unchanged.
			if (Operators.CompareString(propName, "id", false) == 0)
			{
				item.Id = propValue;
			}
			else if (Operators.CompareString(propName, "type", false) == 0)
			{
				item.ItemTypeName = propValue;
			}
			else if (Operators.CompareString(propName, "generation", false) == 0)
			{
				item.Generation = propValue;
			}
			else if (Operators.CompareString(propName, "text_color", false) == 0)
			{
				item.Text_color = propValue;
			}
			else if (Operators.CompareString(propName, "relTypeName", false) == 0)
			{
				item.RelationshipTypeName = propValue;
			}
			else if (Operators.CompareString(propName, "itLabel", false) == 0)
			{
				item.ItemTypeLabel = propValue;
			}
			else if (Operators.CompareString(propName, "open_icon", false) == 0)
			{
				item.Icon = propValue;
			}
			else if (Operators.CompareString(propName, "config_id", false) == 0)
			{
				item.Config_id = propValue;
			}
			else if (Operators.CompareString(propName, "major_rev", false) == 0)
			{
				item.Major_rev = propValue;
			}
			else if (Operators.CompareString(propName, "keyed_name", false) == 0)
			{
				item.Keyed_name = propValue;
			}
		}

		[Obsolete("Use StructureItem.ToString instead.", false)]
		protected virtual StringBuilder GetXmlForSingleItem(StructureItem si, ref StringBuilder res)
		{
			if (si == null)
			{
				throw new ArgumentNullException("si");
			}
			// A null builder is replaced, and the caller receives the new one through the ref
			// parameter.
			if (res == null)
			{
				res = new StringBuilder();
			}
			res.Append(si.ToString());
			return res;
		}

		/// <summary>
		/// Compares a StructureItem and its children against another StructureItem and its children equivalent is done recursively
		/// matching children based on their itm_idrel. Wherever there is a change in a StructureItem (change in related item and/or
		/// change in a filtered prop), the showOption will be set accordingly. Used by the VPB by 'Compare to other Version'
		/// functionality
		/// </summary>
		[Obsolete("Use StructureItem.CompareTo(StructureItem, withChildItems) instead.", false)]
		public virtual void CompareStructureItems(StructureItem aItem, StructureItem bItem)
		{
			if (aItem == null)
			{
				throw new ArgumentNullException("aItem");
			}

			aItem.CompareTo(bItem, true);
		}
		
		[Obsolete("Use StructureItem.ToString(includeSubTrees) instead.", false)]
		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public string GetXML(StructureItem rootItem)
		{
			if (rootItem == null)
			{
				throw new ArgumentNullException("rootItem");
			}

			return rootItem.ToString(true);
		}

		[Obsolete("Method will be removed. Do not use it!", false)]
		protected virtual InnovatorDataSet GetItemPropsFromDB(XmlElement itemTypeInfo, string itemId)
		{
			if (itemTypeInfo == null)
			{
				throw new ArgumentNullException("itemTypeInfo");
			}
			return this.GetItemsInfoFromDatabase(CCO.Cache.GetItemTypeFromCache(CriteriaType.ByID, itemTypeInfo.GetAttribute("id")),
																																			null, new string[] { itemId });
		}

		[Obsolete("This function will be removed from future Versions. Use another function 'GetItemStructure'", false)]
		public virtual StructureItem GetSingleStructureItem(XmlElement itemTypeInfo, string itemId, string uniqueId)
		{
			if (itemTypeInfo == null)
			{
				throw new ArgumentNullException("itemTypeInfo");
			}
			// Depth 0 returns only the root item, with no children loaded.
			return GetItemTree(itemTypeInfo.GetAttribute("name"), itemId, 0);
		}

		[Obsolete("Method will be removed. Do not use it! CompareItems(itemTypeName, itemId, compareToItemTypeName, compareToId, levelsToSelect) instead.", false)]
		public virtual string CompareItems(string itemTypeName, string itemId, string compareToId, int levelsToSelect)
		{
			// The comparison item is assumed to have the same item type as the source item.
			return CompareItems(itemTypeName, itemId, itemTypeName, compareToId, levelsToSelect);
		}

		/// <summary>
		/// Sets or returns the color to use for highlighting differences between BOMs.
		/// </summary>
		[Obsolete("This property will be removed from future Versions. Use another StructureItem.ColorsDifferent", false)]
		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public string differentColor
		{
			get
			{
				return StructureItem.ColorsDifferent;
			}
			set
			{
				// Writes a static StructureItem value, so the change applies to every
				// StructureItem, not only to trees built by this browser.
				StructureItem.ColorsDifferent = value;
			}
		}

		/// <summary>
		/// Sets or returns the color to use for indicating equivalence between BOMs.
		/// </summary>
		[Obsolete("This property will be removed from future Versions. Use another StructureItem.ColorsEqual", false)]
		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public string equalColor
		{
			get
			{
				return StructureItem.ColorsEqual;
			}
			set
			{
				// Also static, so the color changes for all StructureItem instances.
				StructureItem.ColorsEqual = value;
			}
		}

		/// <summary>
		/// Sets or returns the color to use for indicating differences between various versions of a
		/// single item.
		/// </summary>
		[Obsolete("This property will be removed from future Versions. Use another StructureItem.ColorsEqual", false)]
		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public string differentRevisionsColor
		{
			get
			{
				return StructureItem.ColorsDifferentRevisions;
			}
			set
			{
				// Also static on StructureItem, so setting it here changes it everywhere.
				StructureItem.ColorsDifferentRevisions = value;
			}
		}
		
		#endregion
	}
}
