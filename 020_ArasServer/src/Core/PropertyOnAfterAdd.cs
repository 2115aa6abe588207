using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	/// <summary>
	/// After a Property is added: an item property whose data source is File makes its ItemType a
	/// member of FileContainerItems, so the files its items hold get locators.
	/// </summary>
	internal class PropertyOnAfterAdd : CCProxy, IInternalMethod
	{
		internal PropertyOnAfterAdd(CallContext callContext) : base(callContext) { }

		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			var args = (OnAfterAddEventArgs)eventData;
			foreach (var property in ReadProperties(CCO, args.IdList))
			{
				if (property.IsFileProperty)
				{
					CommonFileMethods.AddItemTypeToFileContainerItemsIfNeeded(CCO, CCO.Cache, CCO.ApplyItem, CCO.DB.InnDatabase, property.SourceId);
				}
			}
		}

		internal sealed class PropertyRow
		{
			internal string Id;
			internal string Name;
			internal string SourceId;
			internal bool IsFileProperty;
		}

		/// <summary>
		/// The stored Property rows with the given ids.
		/// </summary>
		internal static List<PropertyRow> ReadProperties(CallContext callContext, IEnumerable<string> ids)
		{
			var connection = callContext.DB.InnDatabase;
			var criteria = new ItemCriteria(callContext.ErrorLookup, "id", ids.ToArray());
			var rows = connection.ExecuteSelectCommand(
				"SELECT id, name, source_id, data_type, data_source FROM " + connection.GetTableName("Property") + " WHERE " + criteria.SqlClause,
				new InnovatorDBCommandParameterCollection(criteria));
			var result = new List<PropertyRow>();
			while (!rows.Eof)
			{
				result.Add(new PropertyRow
				{
					Id = (string)rows["id"],
					Name = (string)rows["name"],
					SourceId = (string)rows["source_id", null],
					IsFileProperty = IsFileProperty((string)rows["data_type", null], (string)rows["data_source", null])
				});
				rows.MoveNext();
			}
			return result;
		}

		/// <summary>
		/// The same test as ItemTypeInfo.GetPropertiesOfTypeFile.
		/// </summary>
		internal static bool IsFileProperty(string dataType, string dataSource)
		{
			return string.Equals(dataType, "item", StringComparison.Ordinal)
				&& string.Equals(dataSource, CommonFileMethods.SpecialItemTypes[CommonFileMethods.FileItemTypeName], StringComparison.Ordinal);
		}
	}
}
