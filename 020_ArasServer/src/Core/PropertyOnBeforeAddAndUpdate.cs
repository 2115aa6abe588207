using System;
using System.Xml;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	/// <summary>
	/// Before a Property is added or updated. A new Property has nothing stored yet. For a stored
	/// File property, the locators follow the edit: a rename moves them to the new name, and an
	/// edit that makes it no File property removes them (PropertyOnAfterUpdate adds the locators
	/// of a property that becomes one).
	/// </summary>
	internal class PropertyOnBeforeAddAndUpdate : CCProxy, IInternalMethod
	{
		internal PropertyOnBeforeAddAndUpdate(CallContext callContext) : base(callContext) { }

		public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			var args = eventData as OnBeforeUpdateEventArgs;
			if (args == null)
			{
				return;
			}

			XmlElement item = CCO.XML.GetNotNullRequestItem(inDom);
			foreach (var property in PropertyOnAfterAdd.ReadProperties(CCO, args.IdList))
			{
				if (!property.IsFileProperty)
				{
					continue;
				}

				string newName = XML.GetNodeElement(item, "name") ?? property.Name;
				string newDataType = XML.GetNodeElement(item, "data_type") ?? "item";
				string newDataSource = XML.GetNodeElement(item, "data_source") ?? CommonFileMethods.SpecialItemTypes[CommonFileMethods.FileItemTypeName];

				if (!PropertyOnAfterAdd.IsFileProperty(newDataType, newDataSource))
				{
					CommonFileMethods.CheckAndDeleteUnusedFileContainerLocators(CCO, property.SourceId, property.Name, CCO.DB.InnDatabase);
				}
				else if (!string.Equals(newName, property.Name, StringComparison.Ordinal))
				{
					var connection = CCO.DB.InnDatabase;
					var parameters = new InnovatorDBCommandParameterCollection();
					parameters.Add("@new_name", InnovatorDataType.string_, newName);
					parameters.Add("@container_type_id", InnovatorDataType.item_, property.SourceId);
					parameters.Add("@old_name", InnovatorDataType.string_, property.Name);
					connection.ExecuteSQL("UPDATE " + connection.GetTableName(CommonFileMethods.FileContainerLocatorItemTypeName) +
						" SET container_property_name = @new_name WHERE container_type_id = @container_type_id AND container_property_name = @old_name", parameters);
				}
			}
		}
	}
}
