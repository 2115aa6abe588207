/*
 * Turns a saved polymorphic ItemType into its database and metadata pieces. The work runs in a
 * fixed order: first the List of morphae, then the view over the morphae tables, then the
 * server-event links, and last the file-container cleanup. The list and view steps stop the run on
 * any fault in outDom, because the view reads the same fetched ItemType. Checkprop serves the view
 * step: it checks that each column exists on every morph. The private methods share only CCO and
 * outDom, and each fetches the ItemType again by the request id.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using Aras.VisualBasic.CompilerServices;

using System.Collections;
using System.Xml;

namespace Aras.Server.Core
{
	internal class ItemTypeOnAfterPolymorphic : CCProxy, IInternalMethod 
    {
		/// <summary>
		/// Matches a whole data_type value of federated or foreign, in any case. Checkprop reports
		/// a property with either type as WrongDataType, since such a property has no real column
		/// to select.
		/// </summary>
		private readonly Regex _fantomDataTypes = new Regex(@"^federated$|^foreign$", RegexOptions.IgnoreCase);
		
		internal ItemTypeOnAfterPolymorphic(CallContext callContext) : base(callContext)
        {
        }

		/// <summary>
		/// Acts only when the database row for this id has IMPLEMENTATION_TYPE 'polymorphic'. For
		/// any other ItemType it returns and leaves outDom untouched.
		/// </summary>
		private void IInternalMethod_Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);
			string notEmptyId = CCO.XML.GetNotEmptyId(notNullRequestItem);
			// The id and the type name are bound as parameters. Only the table name comes from
			// GetTableName.
			string sql = (" SELECT [ID]" 
              + (" FROM " + InnDatabase.GetTableName("ItemType")) 
              + " WHERE [ID] = @id" 
              + " AND [IMPLEMENTATION_TYPE] = @polymorphic");
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@id", InnovatorDataType.item_, notEmptyId);
			parameters.Add("@polymorphic", InnovatorDataType.string_, "polymorphic");
			InnovatorDataSet idset = InnDatabase.ExecuteSelectCommand(sql, parameters);
			
			// No matching row means the ItemType is not polymorphic, so none of the steps below
			// apply.
			if (idset.Eof)
				return;

			// create the morphae list
			create_polyitem_list(inDom, outDom);
			if (XML.HasAnyFault(outDom))
				return;
			// create the polyitem view
			create_polyitem_view(inDom, outDom);
			if (XML.HasAnyFault(outDom))
				return;
			// create the polyitem events
			create_polyitem_events(inDom, outDom);
			// remove polyitem from all file containers
			string[] fileContainerItemMorphaeIds = Aras.Server.Core.Files.CommonFileMethods.GetFileContainerItemsMorphaeIds(CCO, CCO.DB.InnDatabase, new string[] { notEmptyId });
			if (fileContainerItemMorphaeIds.Length > 0)
			{
				RemoveItemTypeFromFileContainerItems removeItem = new RemoveItemTypeFromFileContainerItems(CCO);
				removeItem.Main(null, null, new OnBeforeDeleteEventArgs(null, new List<string> { notEmptyId }));
			}
		}
		
		/// <summary>
		/// The interface entry point forwards straight to the private implementation.
		/// </summary>
		void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
            IInternalMethod_Main(inDom, outDom, eventData);
		}

		/// <summary>
		/// Keeps a List named after the ItemType that holds one Value per morph, whose value is the
		/// morph id. Along the way, if the itemtype property still points at a differently named
		/// List, that List is renamed first. Faults are copied or left in outDom.
		/// </summary>
		private void create_polyitem_list(XmlDocument inDom, XmlDocument outDom)
        {
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);
			string itemTypeId = notNullRequestItem.GetAttribute("id");
			XmlDocument getRequest = XML.CreateNewXMLDocument();
			XmlDocument dataSourceXmlDoc = XML.CreateNewXMLDocument();
			// levels='1' brings back the Property and Morphae relationships that both loops below
			// read. The id is placed into the AML text as it is.
			getRequest.LoadXml("<Item type='ItemType' action='get' levels='1'>" + "<id>" + itemTypeId + "</id>" + "</Item>");
			CCO.ApplyItem.ApplyItem_Internal(getRequest, dataSourceXmlDoc);
			XmlElement itemTypeItem = CCO.XML.GetNotNullRequestItem(dataSourceXmlDoc);
			// The name comes from the cache, not from the fetched XML. That cached name is the
			// target List name.
			ItemTypeInfo itemTypeFromCache = CCO.Cache.GetItemTypeFromCache(CriteriaType.IDStr, itemTypeId);
			string name = itemTypeFromCache.Name;
			
			XmlNodeList propertyItems = itemTypeItem.SelectNodes("Relationships/Item[@type='Property']");
			foreach (XmlElement propertyItem in propertyItems)
			{
				string propertyName = propertyItem.SelectSingleNode("name").InnerText;
				// Only the property named exactly itemtype is considered, using a case-sensitive
				// compare.
				if (Operators.CompareString("itemtype", propertyName, false) == 0)
				{
					string dataSourceName = propertyItem.SelectSingleNode("data_source").Attributes["keyed_name"].InnerText;
					// Example: the data source is Old_List and the ItemType is Part_Poly. The List
					// Old_List is fetched and renamed to Part_Poly, and the property's data_source
					// then points at Part_Poly.
					if (Operators.CompareString(dataSourceName, name, false) != 0)
					{
						XmlDocument listRequest = XML.CreateNewXMLDocument();
						XmlDocument listResult = XML.CreateNewXMLDocument();
						listRequest.LoadXml("<Item type='List' levels='1'>" + "<name>" + dataSourceName + "</name>" + "<Relationships/>" + "</Item>");
						CCO.GetItem.GetItemInternal(listRequest, listResult);
						XmlElement listItem = CCO.XML.GetNotNullResponseItem(listResult);
						listItem.SetAttribute("action", "update");
						listItem.SelectSingleNode("name").InnerText = name;
						// The List is unlocked if someone holds it, then locked by this session.
						// The update is applied and the List is unlocked again. Each step stops on
						// a fault.
						if (Operators.CompareString(XML.GetNodeElement(
							listItem, "locked_by_id"), "", false) != 0)
						{
							CCO.LockUnlock.UnlockItem(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables,
								CCO.ErrorLookup, CCO.ServerEvents, CCO.GetItem, CCO.DeleteItem, listResult, outDom);
							if (XML.HasAnyFault(outDom))
							{
								return;
							}
						}
						CCO.LockUnlock.LockItem(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables,
							CCO.ErrorLookup, CCO.ServerEvents, CCO.GetItem, CCO.AddItem, CCO.Permissions, listResult, outDom);
						if (XML.HasAnyFault(outDom))
						{
							return;
						}
						CCO.ApplyItem.ApplyItem_Internal(listResult, outDom);
						if (XML.HasAnyFault(outDom))
						{
							return;
						}
						CCO.LockUnlock.UnlockItem(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables,
							CCO.ErrorLookup, CCO.ServerEvents, CCO.GetItem, CCO.DeleteItem, listResult, outDom);
						if (XML.HasAnyFault(outDom))
						{
							return;
						}
						// set the name of the data source to the new polymorphic item name
						XmlElement dataSourceElement = (XmlElement)propertyItem.SelectSingleNode("data_source");
						dataSourceElement.SetAttribute("keyed_name", name);
						// now the same for the polymorphic item which contains the new list
						itemTypeItem.SetAttribute("action", "update");
						CCO.ApplyItem.ApplyItem_Internal(dataSourceXmlDoc, outDom);
						if (XML.HasAnyFault(outDom))
						{
							return;
						}
						// Drops the database view named after the old List name, once the ItemType
						// update has succeeded.
						InnDatabase.DropView(dataSourceName);
					}
				}
			}
			//now add the morphae
			XmlNodeList morphaeItems = itemTypeItem.SelectNodes("Relationships/Item[@type='Morphae']/related_id/Item");
			XmlDocument listDoc = XML.CreateNewXMLDocument();
			XmlDocument listResultDoc = XML.CreateNewXMLDocument();
			// Looks up the List whose name equals the ItemType name. A fault with a nonzero code
			// is copied to outDom and ends the method.
			listDoc.LoadXml("<Item type='List' levels='1'>" + "<name>" + name + "</name>" + "<Relationships/>" + "</Item>");
			CCO.GetItem.GetItemInternal(listDoc, listResultDoc);
			if (XML.HasNonZeroFault(listResultDoc))
			{
				XML.CopyXmlDocument(outDom, listResultDoc);
				return;
			}
			XmlElement listRequestItem = CCO.XML.GetNotNullRequestItem(listDoc);
			XmlElement existingList;
			// A zero-code fault is treated as no existing List, so a create request is built.
			// Otherwise the existing List is edited by its id.
			if (XML.HasZeroFault(listResultDoc))
			{
				existingList = null;
				listRequestItem.SetAttribute("action", "create");
			}
			else
			{
				existingList = CCO.XML.GetNotNullResponseItem(listResultDoc);
				listRequestItem.SetAttribute("id", existingList.GetAttribute("id"));
				listRequestItem.SetAttribute("action", "edit");
				if (Operators.CompareString(XML.GetNodeElement(existingList, "locked_by_id"), "", false) != 0)
				{
					CCO.LockUnlock.UnlockItem(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables, CCO.ErrorLookup, CCO.ServerEvents,
						CCO.GetItem, CCO.DeleteItem, listDoc, outDom);
					if (XML.HasAnyFault(outDom))
					{
						return;
					}
				}
			}
			XmlElement listRelationships = (XmlElement) listRequestItem.SelectSingleNode("Relationships");
			// Each morph adds one Value to the request. A Value that already exists with the same
			// value is edited by its id; a new one is added.
			foreach (XmlElement morphItem in morphaeItems)
			{
				string morphId = morphItem.GetAttribute("id");
				// The cache entry for the morph is cleared first, so Label and Name are read
				// fresh.
				CCO.Cache.ClearCacheByID("", morphId);
				ItemTypeInfo morphType = CCO.Cache.GetItemTypeFromCache(CriteriaType.IDStr, morphId);
				XmlElement valueItem = listDoc.CreateElement("Item");
				listRelationships.AppendChild(valueItem);
				valueItem.SetAttribute("type", "Value");
				XML.SetItemProperty(valueItem, "value", morphId);
				string label = morphType.Label;
				// An empty Label falls back to the morph's Name.
				if (Operators.CompareString(label, "", false) == 0)
				{
					label = morphType.Name;
				}
				XML.SetItemProperty(valueItem, "label", label);
				string valueXPath = "Relationships/Item[@type='Value'][value='" + morphId + "']";
				XmlElement existingValue = null;
				if (existingList != null)
				{
					existingValue = (XmlElement) existingList.SelectSingleNode(valueXPath);
				}
				if (existingValue == null)
				{
					valueItem.SetAttribute("action", "add");
				}
				else
				{
					valueItem.SetAttribute("action", "edit");
					valueItem.SetAttribute("id", existingValue.GetAttribute("id"));
				}
			}
			// Every existing Value whose value is no longer among the morphae is queued for
			// delete. The List therefore ends up with exactly one Value per current morph.
			if (existingList != null)
			{
				XmlNodeList existingValues = existingList.SelectNodes("Relationships/Item[@type='Value']/value");
				IEnumerator valueEnumerator = existingValues.GetEnumerator();
				try
				{
                    while (valueEnumerator.MoveNext())
                    {
                        XmlElement valueNode = (XmlElement) valueEnumerator.Current;
						string valueText = valueNode.InnerText;
						string valueXPath = "Relationships/Item[@type='Value'][value='" + valueText + "']";
						if (listRequestItem.SelectSingleNode(valueXPath) == null)
						{
							// ImportNode with deep set to false copies the Value element and its
							// attributes, such as id and type, but none of its children. That is
							// enough for a delete.
							XmlElement deletedValue = (XmlElement)listDoc.ImportNode(valueNode.ParentNode, false);
							deletedValue.SetAttribute("action", "delete");
							listRelationships.AppendChild(deletedValue);
						}
					}
				}
				finally
				{
					if (valueEnumerator is IDisposable)
					{
						(valueEnumerator as IDisposable).Dispose();
					}
				}
			}
			
			// The result goes into listResultDoc and is copied to outDom only when it holds a
			// fault.
			CCO.ApplyItem.ApplyItem_Internal(listDoc, listResultDoc);
			if (XML.HasAnyFault(listResultDoc))
			{
				XML.CopyXmlDocument(outDom, listResultDoc);
			}
		}

		/// <summary>
		/// Returns a CheckPropResult as an int. The result is DoesNotExist when the ItemType has no
		/// property with that name, WrongDataType for federated or foreign properties, and Ok
		/// otherwise.
		/// </summary>
		private int Checkprop(string itmid, string propname)
        {
			string sql = (("SELECT [id], [data_type]" 
              + (" FROM " + InnDatabase.GetTableName("Property"))) 
              + " WHERE [source_id]=@itemid AND [name]=@propname");
			
			InnovatorDBCommandParameterCollection parameters;
			parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@itemid", InnovatorDataType.item_, itmid);
			parameters.Add("@propname", InnovatorDataType.string_, propname);
			InnovatorDBCommand dbCommand = InnDatabase.CreateCommand(sql, parameters);
			
			InnovatorDataSet RC = dbCommand.ExecuteReader();
			if (RC.Eof)
				return (int)CheckPropResult.DoesNotExist;
			// Only the first returned row's data_type is tested.
			if (_fantomDataTypes.IsMatch(Conversions.ToString(RC["data_type"])))
				return (int)CheckPropResult.WrongDataType;
			return (int)CheckPropResult.Ok;
		}

		/// <summary>
		/// Replaces the ItemType's instance_data table or view with a view that UNION ALLs one
		/// SELECT per morph. Each SELECT takes every property column of the polymorphic type, with
		/// the morph id as a constant ITEMTYPE column. If any column check fails, it returns before
		/// anything is dropped.
		/// </summary>
		private void create_polyitem_view(XmlDocument inDom, XmlDocument outDom)
        {
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);
			string itemTypeId = notNullRequestItem.GetAttribute("id");
			XmlDocument getRequest = XML.CreateNewXMLDocument();
			XmlDocument getResult = XML.CreateNewXMLDocument();
			getRequest.LoadXml("<Item type='ItemType' action='get' levels='1' >" + ("<id>" + itemTypeId + "</id>") + "</Item>");
			CCO.ApplyItem.ApplyItem_Internal(getRequest, getResult);
			XmlElement itemTypeItem = CCO.XML.GetNotNullRequestItem(getResult);
			ItemTypeInfo itemTypeFromCache = CCO.Cache.GetItemTypeFromCache(CriteriaType.IDStr, itemTypeId);
			CCO.Logger.debuglog("itemtype", itemTypeItem);
			CCO.Logger.debuglog("itmtype", itemTypeFromCache);
			string instance_data = itemTypeFromCache.Instance_data;
			XmlNodeList morphaeItems = itemTypeItem.SelectNodes("Relationships/Item[@type='Morphae']/related_id/Item");
			string viewSql = "";
			// With no morphae, the view selects ItemType's own columns with WHERE 1=0, so it
			// exists but returns no rows.
			if (morphaeItems.Count == 0)
			{
				ItemTypeInfo itemTypeType = CCO.Cache.GetItemTypeFromCache(CriteriaType.NameStr, "ItemType");
				viewSql = string.Format(CultureInfo.InvariantCulture, "SELECT " + itemTypeType.GetPropertyNamesForSelectAll(CCO.Cache) + " FROM {0} WHERE 1=0", new object[] {
					InnDatabase.GetTableName("ITEMTYPE")
				});
			}
			// columnNames keeps the order of the view's columns. translatedColumns maps each
			// ml_string language column back to its base property name, so Checkprop can look it
			// up.
			ArrayList columnNames = new ArrayList();
			Hashtable translatedColumns = new Hashtable();
			IEnumerator nameEnumerator = itemTypeItem.SelectNodes("Relationships/Item[@type='Property']/name").GetEnumerator();
			try
			{
				while (nameEnumerator.MoveNext())
				{
					XmlElement nameNode = (XmlElement) nameEnumerator.Current;
					string propertyName = nameNode.InnerText;
					XmlElement dataTypeNode = (XmlElement)nameNode.ParentNode.SelectSingleNode("data_type");
					string dataType = "";
					if (dataTypeNode != null)
					{
						dataType = dataTypeNode.InnerText;
					}
					// The itemtype property is left out because each SELECT supplies ITEMTYPE
					// itself, as the constant morph id.
					if (Operators.CompareString(propertyName, "itemtype", false) != 0)
					{
						// An ml_string property adds one column per entry in its translations list
						// instead of a single column.
						if (Operators.CompareString(dataType, "ml_string", false) == 0)
						{
							PropertyTranslationsList translations = I18NHelper.GetTranslationsList4Property(propertyName, "faked_src_id", false);
							int index = 0;
							while (index < translations.Count)
							{
								string translatedName = translations[index].Name;
								columnNames.Add(translatedName);
								translatedColumns.Add(translatedName, propertyName);
								checked { ++index; }
							}
						}
						else
						{
							columnNames.Add(propertyName);
						}
					}
				}
			}
			finally
			{
				if (nameEnumerator is IDisposable)
				{
					(nameEnumerator as IDisposable).Dispose();
				}
			}
			IEnumerator morphaeEnumerator = morphaeItems.GetEnumerator();
			try
			{
				while (morphaeEnumerator.MoveNext())
				{
					XmlElement morphItem = (XmlElement) morphaeEnumerator.Current;
					string morphId = morphItem.GetAttribute("id");
					ItemTypeInfo morphType = CCO.Cache.GetItemTypeFromCache(CriteriaType.IDStr, morphId);
					string morphInstanceData = morphType.Instance_data;
					bool is_versionable = morphType.Is_versionable;
					// The morph id becomes a SQL string literal with any single quote doubled.
					string selectList = string.Concat(new string[] {"COALESCE('", morphId.Replace("'", "''"), "', NULL) as ITEMTYPE"});
					IEnumerator columnEnumerator = columnNames.GetEnumerator();
					while (columnEnumerator.MoveNext())
					{
						string columnName = Conversions.ToString(columnEnumerator.Current);
						int checkResult = Checkprop(
							morphId, Conversions.ToString(!translatedColumns.ContainsKey(columnName) ? columnName : translatedColumns[columnName]));
						// Every column except effective_date, release_date and superseded_date
						// must pass Checkprop on this morph. Otherwise a fault naming both
						// instance_data values and the column is set, and the view is not built.
						if (!(Operators.CompareString(columnName, "effective_date", false) == 0 |
							Operators.CompareString(columnName, "release_date", false) == 0 |
							Operators.CompareString(columnName, "superseded_date", false) == 0))
						{
							if (checkResult != (int)CheckPropResult.Ok)
							{
								XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("create_polyitem_view_bad_property",
									instance_data, morphInstanceData, columnName));
								return;
							}
						}
						// A non-versionable morph supplies NULL for the three date columns.
						// Example: with columns name and effective_date, morph B that is not
						// versionable gives SELECT COALESCE('B', NULL) as ITEMTYPE, tableB.name as
						// name,NULL as effective_date FROM tableB.
						if (!is_versionable &
							(Operators.CompareString(columnName, "effective_date", false) == 0 |
							Operators.CompareString(columnName, "release_date", false) == 0 |
							Operators.CompareString(columnName, "superseded_date", false) == 0))
						{
							selectList = selectList + ",NULL as " + columnName;
						}
						else
						{
							selectList = string.Concat(new string[] {
								selectList, ", ", InnDatabase.GetTableName(morphInstanceData), ".", columnName, " as ", columnName
							});
						}
					}
					// The morph SELECTs are joined with UNION ALL, so rows from different morphae
					// are never merged as duplicates.
					if (Operators.CompareString(viewSql, "", false) != 0)
					{
						viewSql += " UNION ALL ";
					}
					viewSql = string.Concat(new string[] {
						viewSql, "SELECT ", selectList, " FROM ", InnDatabase.GetTableName(morphInstanceData)
					});
				}
			}
			finally
			{
				if (morphaeEnumerator is IDisposable)
				{
					(morphaeEnumerator as IDisposable).Dispose();
				}
			}
			string createViewSql = string.Concat(new string[] {
				"CREATE VIEW ", InnDatabase.GetDBObjectOwnerPrefix(), InnDatabase.GetTableName(instance_data), " AS ", viewSql});
			// Any table and any view named instance_data are dropped before the view is created
			// under that name.
			InnDatabase.DropTable(instance_data);
			InnDatabase.DropView(instance_data);
			InnDatabase.ExecuteSQL(createViewSql);
		}

		/// <summary>
		/// Runs create_polyitem_event for each of the seven listed event names, each into its own
		/// document.
		/// </summary>
		private void create_polyitem_events(XmlDocument inDom, XmlDocument outDom)
        {
			string[] eventNames = new string[] {
				"onBeforeDelete",
				"onBeforeLock",
				"onBeforeUnlock",
				"onBeforeVersion",
				"onBeforeUpdate",
				"onBeforeAdd",
				"onBeforeCopy"
			};
			
			foreach (string eventName in eventNames)
			{
				XmlDocument eventDom = XML.CreateNewXMLDocument();
				create_polyitem_event(inDom, eventDom, eventName);
				// A result is copied into outDom only while outDom holds no nonzero fault. outDom
				// therefore keeps the first nonzero fault, or else the last event's result. All
				// seven events are still attempted.
				if (!XML.HasNonZeroFault(outDom))
					XML.CopyXmlDocument(outDom, eventDom);
			}
			XML.HasNonZeroFault(outDom);
		}

		/// <summary>
		/// Links the Method named polymorphic_item_ plus the event name to this ItemType as a
		/// Server Event for that event. Any fault from the Method lookup is left in outDom.
		/// </summary>
		private void create_polyitem_event(XmlDocument inDom, XmlDocument outDom, string eventName)
        {
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);
			string itemTypeId = notNullRequestItem.GetAttribute("id");
			XmlDocument requestDoc = XML.CreateNewXMLDocument();
			requestDoc.LoadXml("<Item type='Method' select='id'>" + "<name>polymorphic_item_" + eventName + "</name>" + "</Item>");
			CCO.GetItem.GetItemInternal(requestDoc, outDom);
			if (XML.HasAnyFault(outDom))
			{
				return;
			}
			string methodId = CCO.XML.GetNotNullResponseItem(outDom).GetAttribute("id");
			requestDoc.LoadXml("<Item type='Server Event' select='id'>" + "\t<source_id>" + itemTypeId + "</source_id>" + "\t<related_id>" + methodId + "</related_id>" + "\t<server_event>" + eventName + "</server_event>" + "</Item>");
			CCO.GetItem.GetItemInternal(requestDoc, outDom);
			// A nonzero fault ends the method, and so does a found Server Event. Only a zero-code
			// fault, meaning no match, goes on to the add.
			if (XML.HasNonZeroFault(outDom))
				return;
			if (!XML.HasAnyFault(outDom))
				return;

			// item not found...
			CCO.Logger.debuglog("create_polyitem_events", requestDoc);
			// The same query document, holding source_id, related_id and server_event, is used as
			// the add request.
			CCO.AddItem.AddItemImpl(requestDoc, outDom);
		}

		/// <summary>
		/// The values are returned as ints by Checkprop; only Ok lets a column through.
		/// </summary>
		private enum CheckPropResult
		{
			Ok,
			DoesNotExist,
			WrongDataType
		}
	}
}
