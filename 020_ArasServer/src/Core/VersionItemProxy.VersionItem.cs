using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Xml;

namespace Aras.Server.Core
{
	internal partial class VersionItemProxy
	{
		/// <summary>
		/// Makes a new generation of each item the request names (or of idsToProcess). The old
		/// generations stop being current before the new rows are inserted, so floating finds the
		/// new rows; then the lifecycle, floating references and relationships follow the new
		/// generations, and the request is applied to them as an update.
		/// </summary>
		internal void VersionItem(XmlDocument itemDom, VersionItemOptions options, XmlDocument responseDom, string[] idsToProcess = null)
		{
			XmlElement item = CCO.XML.GetNotNullRequestItem(itemDom);
			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(item);
			ItemCriteria itemCriteria = idsToProcess == null
				? new ItemCriteria(CCO.ErrorLookup, "[ID]", item)
				: new ItemCriteria(CCO.ErrorLookup, "[ID]", idsToProcess);

			ListDictionary[] versionItemsProperties = GetItemsToVersion(itemType, itemCriteria);
			string[] allGenerationsIds = GetIdsOfAllGenerationsForVersionedItems(itemType, itemCriteria);
			if (!options.IgnorePermissions)
			{
				CheckPermissions(itemType, versionItemsProperties);
			}

			ResetIsCurrentFlagOnAllGenerations(itemType, allGenerationsIds);
			UnlockVersionedItems(itemType, versionItemsProperties, GetVersionDoUnlockValue(itemType, item));

			// onBeforeVersion sees one item at a time through the request's id attribute.
			string requestedId = item.GetAttribute("id");
			CCO.ServerEvents.OnBeforeVersion(itemType, itemDom, versionItemsProperties);
			if (string.IsNullOrEmpty(requestedId))
			{
				item.RemoveAttribute("id");
			}
			else
			{
				item.SetAttribute("id", requestedId);
			}

			Dictionary<string, string> oldIdsNewIds = InsertNewInstances(itemType, versionItemsProperties, options);
			Dictionary<string, HashSet<string>> newIdsGroupedByState = GroupNewIdsByLifeCycleState(versionItemsProperties, oldIdsNewIds);
			// A new generation reset to its map's start state gets a new revision when updated.
			if (HandleLifeCycleChanges(itemType, newIdsGroupedByState))
			{
				XML.RemoveItemProperty(item, "major_rev");
			}

			FloatPropertiesAndRelationships(itemType, allGenerationsIds);
			Dictionary<string, string> relationshipsOldIdsNewIds = CloneRelatedRelationships(itemType, versionItemsProperties, oldIdsNewIds);
			CCO.ServerEvents.OnAfterVersion(itemType, oldIdsNewIds);

			item.SetAttribute("oldId", itemCriteria.ParamValue);
			// Relationships of the request now name the copies made for the new generations.
			if (relationshipsOldIdsNewIds != null)
			{
				foreach (KeyValuePair<string, string> oldIdNewId in relationshipsOldIdsNewIds)
				{
					var relationship = item.SelectSingleNode("Relationships/Item[@id='" + oldIdNewId.Key + "']") as XmlElement;
					if (relationship != null)
					{
						relationship.SetAttribute("id", oldIdNewId.Value);
					}
				}
			}

			itemType.UpdateItemAfterVersion(item, options, responseDom, itemCriteria, oldIdsNewIds, newIdsGroupedByState, CCO.UpdateItem);
			if (XML.HasAnyFault(responseDom))
			{
				return;
			}

			if (string.Equals(itemType.Name, "File", StringComparison.Ordinal))
			{
				CCO.ExportImport.FixFileLocated(item);
			}
		}
	}
}
