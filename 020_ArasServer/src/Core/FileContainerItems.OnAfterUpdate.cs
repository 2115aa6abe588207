/*
 * Keeps file container locators in step with the file properties of container items after an
 * update. It loads the item type's file properties and the existing locators of the updated items.
 * It then reads each item's stored property values from its table and compares them property by
 * property. Missing locators are created for non-empty values, a changed value has its old locator
 * deleted and a new one created, and unchanged values are left alone. Old file ids are gathered as
 * orphaned and new ones as contained, and both lists go to CommonFileMethods after the loop.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Xml;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	internal class FileContainerItemsOnAfterUpdate : CCProxy, IInternalMethod
	{
		internal FileContainerItemsOnAfterUpdate(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		/// <summary>
		/// Old file ids whose locator was removed; reset at the start of each Main.
		/// </summary>
		private List<string> _orphanedFileIds;

		/// <summary>
		/// File ids that received a locator in this call, filled by Main and by
		/// CreateFileLocatorForItemPropertyIfNeeded.
		/// </summary>
		private List<string> _fileIdsWithContainer;

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			_orphanedFileIds = new List<string>();
			_fileIdsWithContainer = new List<string>();
			var args = (OnAfterUpdateEventArgs)eventData;
			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, args.TypeId);
			var fileProperties = itemType.GetPropertiesOfTypeFile(CCO);
			var fileProperiesNames = fileProperties.Select(prop => prop.Name);
			var updatedItemsIds = args.NewItemsIds;
			var criteriaForContainerIdsOfAllItemsBeingUpdated = new ItemCriteria(CCO.ErrorLookup, "container_id", updatedItemsIds);
			var fileContainerLocators = CommonFileMethods.GetFileContainerLocatorsInfo(CallContext, criteriaForContainerIdsOfAllItemsBeingUpdated);
			var locatorsByContainerId = fileContainerLocators.GroupBy(x => x.ContainerId);
			var criteriaForAllItemsBeingUpdated = new ItemCriteria(CCO.ErrorLookup, "id", updatedItemsIds);
			var dbConnection = CCO.DB.InnDatabase;
			// The select returns id plus one column per file property for the rows matching the
			// updated ids, so each row holds the values now stored for that item.
			string commandToGetNewFilesIdsOfAllItemsBeingUpdated = @" SELECT id, " + string.Join(",", fileProperiesNames) + " FROM " + dbConnection.GetTableName(itemType) + " WHERE " + criteriaForAllItemsBeingUpdated.SqlClause;
			var newFilesIds = dbConnection.ExecuteSelectCommand(commandToGetNewFilesIdsOfAllItemsBeingUpdated, new InnovatorDBCommandParameterCollection(criteriaForAllItemsBeingUpdated));
			while (!newFilesIds.Eof)
			{
				var newItemId = (string)newFilesIds["id"];
				var locatorForCurrentItem = locatorsByContainerId.FirstOrDefault(fileContainerLocator => fileContainerLocator.Key == newItemId);
				if (locatorForCurrentItem == null)
				{
					foreach (var propertyName in fileProperiesNames)
					{
						var fileIdThatWillBeSetInProperty = (string)newFilesIds[propertyName, null];
						// Create locator
						CreateFileLocatorForItemPropertyIfNeeded(itemType.Id, newItemId, propertyName, fileIdThatWillBeSetInProperty);
					}

					// Advancing before continue is required; without it the loop would read the
					// same row forever.
					newFilesIds.MoveNext();
					continue;
				}

				// Assumes at most one locator per property name for an item, since ToDictionary
				// throws on a duplicate key. Locators for properties outside the file list are
				// never looked at.
				var fileContainerLocatorsOfSelectedItem = locatorForCurrentItem.ToDictionary(fileContainerLocator => fileContainerLocator.ContainerPropertyName,
																				  fileContainerLocator => fileContainerLocator.FileId);
				foreach (var propertyName in fileProperiesNames)
				{
					var fileIdThatWillBeSetInProperty = (string)newFilesIds[propertyName, null];
					if (!fileContainerLocatorsOfSelectedItem.ContainsKey(propertyName))
					{
						// Create locator
						CreateFileLocatorForItemPropertyIfNeeded(itemType.Id, newItemId, propertyName, fileIdThatWillBeSetInProperty);
						continue;
					}

					// Example: the locator for doc points to A and the row now holds B. A's
					// locator is deleted, A goes to the orphaned list, and a locator for B is
					// created. If the row holds null or empty instead, A is still orphaned but
					// nothing is created.
					if (!string.Equals(fileIdThatWillBeSetInProperty, fileContainerLocatorsOfSelectedItem[propertyName]))
					{
						var criteriaForFileContainerLocatorOfOrphanedFileId =
							string.Format(CultureInfo.InvariantCulture,
										  "container_type_id='{0}' AND container_id='{1}' AND container_property_name='{2}' AND file_id = '{3}'",
										  itemType.Id,
										  newItemId,
										  propertyName,
										  fileContainerLocatorsOfSelectedItem[propertyName]);
						// Delete locator of file being pulled away 
						CommonFileMethods.DeleteFileContainerLocator(CCO.DeleteItem, criteriaForFileContainerLocatorOfOrphanedFileId);
						_orphanedFileIds.Add(fileContainerLocatorsOfSelectedItem[propertyName]);
						if (!string.IsNullOrEmpty(fileIdThatWillBeSetInProperty))
						{
							// Create locator of new file
							CommonFileMethods.CreateFileContainerLocator(CCO.AddItem, itemType.Id, newItemId, propertyName, fileIdThatWillBeSetInProperty);
							_fileIdsWithContainer.Add(fileIdThatWillBeSetInProperty);
						}
					}
				}

				newFilesIds.MoveNext();
			}

			if (_orphanedFileIds.Count > 0)
			{
				CommonFileMethods.DeleteFilesOrMoveUnderControlOfOrphanedFilesContainer(CCO, _orphanedFileIds);
			}

			if (_fileIdsWithContainer.Count > 0)
			{
				CommonFileMethods.RemoveFilesFromOrphanedAndGlobalFilesContainers(CCO, _fileIdsWithContainer);
			}
		}

		/// <summary>
		/// Creates a locator only for a non-empty file id and records that id, so an empty property
		/// leaves no locator.
		/// </summary>
		private void CreateFileLocatorForItemPropertyIfNeeded(string itemTypeId, string itemId, string propertyName, string fileId)
		{
			if (!string.IsNullOrEmpty(fileId))
			{
				CommonFileMethods.CreateFileContainerLocator(CCO.AddItem, itemTypeId, itemId, propertyName, fileId);
				_fileIdsWithContainer.Add(fileId);
			}
		}

		#endregion
	}
}
