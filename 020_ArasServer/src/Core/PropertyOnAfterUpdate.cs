using System.Collections.Generic;
using System.Xml;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	/// <summary>
	/// After a Property is updated. A File property makes its ItemType a member of
	/// FileContainerItems, and the items whose column holds a file with no locator for it get one
	/// (a property that has just become a File property). Any other property lets an ItemType that
	/// has no File property left leave FileContainerItems.
	/// </summary>
	internal class PropertyOnAfterUpdate : CCProxy, IInternalMethod
	{
		internal PropertyOnAfterUpdate(CallContext callContext) : base(callContext) { }

		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			var args = (OnAfterUpdateEventArgs)eventData;
			foreach (var property in PropertyOnAfterAdd.ReadProperties(CCO, args.NewItemsIds))
			{
				if (!property.IsFileProperty)
				{
					CommonFileMethods.RemoveItemTypeFromFileContainerItemsIfNeeded(CCO, property.SourceId);
					continue;
				}

				var itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, property.SourceId);
				if (itemType.Implementation_type == ImplementationType.Polymorphic)
				{
					continue;
				}
				CommonFileMethods.AddItemTypeToFileContainerItemsIfNeeded(CCO, CCO.Cache, CCO.ApplyItem, CCO.DB.InnDatabase, property.SourceId);

				var itemIds = GetItemsWithoutLocator(itemType, property);
				if (itemIds.Count > 0)
				{
					FileContainerItemsOnAfterAdd.AddFileContainerLocators(itemType, itemIds.ToArray(), CCO);
				}
			}
		}

		private List<string> GetItemsWithoutLocator(ItemTypeInfo itemType, PropertyOnAfterAdd.PropertyRow property)
		{
			var connection = CCO.DB.InnDatabase;
			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@container_type_id", InnovatorDataType.item_, itemType.Id);
			parameters.Add("@container_property_name", InnovatorDataType.string_, property.Name);
			// The column name comes from the stored Property row.
			var rows = connection.ExecuteSelectCommand(
				"SELECT id FROM " + connection.GetTableName(itemType) + " WHERE " + property.Name + " IS NOT NULL AND id NOT IN (SELECT container_id FROM " +
				connection.GetTableName(CommonFileMethods.FileContainerLocatorItemTypeName) +
				" WHERE container_type_id = @container_type_id AND container_property_name = @container_property_name)", parameters);
			var ids = new List<string>();
			while (!rows.Eof)
			{
				ids.Add((string)rows["id"]);
				rows.MoveNext();
			}
			return ids;
		}
	}
}
