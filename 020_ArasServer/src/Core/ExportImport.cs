/*
 * Copies items in the database, exports an item and everything it references as AML, and queues
 * per-vault file clone and rename requests. The public CopyItem2Internal checks permissions and
 * fires onBeforeCopy. The private overload then plans INSERT…SELECT statements for each source
 * row, its private permission, its dependent items and its relationships. These run together as
 * the secured user, followed by lifecycles, workflows, history and onAfterCopy. Copying a File
 * calls FixFileLocated, which queues the physical copy in _files2CloneDict for ClonePhysicalFiles.
 * ExportItemType drives ExportNextItem, ProcessNextItem and ProcessNextRelationships recursively,
 * and they share one comma-separated ids string.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Text;
using System.IO;
using System.Diagnostics.CodeAnalysis;
using System.ComponentModel;

namespace Aras.Server.Core
{
	/// <summary>
	/// The four dictionaries live as long as the instance. Work queued by FixFileLocated, or by an
	/// earlier rename, is sent by ClonePhysicalFiles or RenamePhysicalFiles. The undo requests
	/// those methods record are replayed by DeleteClonedFiles or RestoreRenamedFiles on the same
	/// instance.
	/// </summary>
	public class ExportImport : CCProxy
	{
		/// <summary>
		/// This dictionary maps the vault URL with list of files to clone.
		/// Vault URL is a Key.
		/// Value is Dictionary where Key is modified file Id and
		/// Value is array of 4 items.
		/// Items are:
		/// 1. target file name
		/// 2. source vault url
		/// 3. source file Id
		/// 4. source file name
		/// </summary>
		private Dictionary<string, Dictionary<string, string[]>> _files2CloneDict = new Dictionary<string, Dictionary<string, string[]>>();

		/// <summary>
		/// Maps a vault URL to an envelope-wrapped DeleteClone request, one entry per vault that
		/// ClonePhysicalFiles sent a CloneFile batch to. DeleteClonedFiles replays the stored
		/// requests in order. Dictionary.Add throws on a repeated vault key, so each vault can be
		/// recorded only once per instance.
		/// </summary>
		private Dictionary<string, string> _clonedFilesDict = new Dictionary<string, string>();

		/// <summary>
		/// This dictionary maps the vault URL with the list of files to rename.
		/// Vault URL is a Key.
		/// Value is a dictionary with the following:
		/// Key = file Id,
		/// Value = array containing file name and old file name.
		/// </summary>
		private Dictionary<string, Dictionary<string, string[]>> _files2Renamedict = new Dictionary<string, Dictionary<string, string[]>>();
		/// <summary>
		/// Maps a vault URL to an envelope-wrapped RenameFile request with each file's two names
		/// swapped. RenamePhysicalFiles records it before it sends the real request, so that
		/// RestoreRenamedFiles can later send the reverse.
		/// </summary>
		private Dictionary<string, string> _renamedfilesdict = new Dictionary<string, string>();

		internal ExportImport(CallContext callContext) : base(callContext) { }

		/// <summary>
		/// Copies one item through CopyItemExInternal, then optionally locks and adds it. do_add
		/// and do_lock count as true for any value but "0", including a missing attribute:
		/// GetAttribute returns "" for an absent do_add, which differs from "0", so the copy is
		/// applied. The File type is rejected before onBeforeCopy runs.
		/// </summary>
		internal void CopyItemInternal(XmlDocument inDom, XmlDocument responseDom)
		{
			XmlElement requestItemElem = CCO.XML.GetNotNullRequestItem(inDom);

			// create a new item? true/false
			bool addNewItem = !string.Equals("0", requestItemElem.GetAttribute("do_add"), StringComparison.Ordinal);
			// lock the new item? true/false
			bool lockNewItem = !string.Equals("0", requestItemElem.GetAttribute("do_lock"), StringComparison.Ordinal);

			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(requestItemElem);
			if (itemType.Name == "File")
			{
				throw new NotSupportedException("Copy not supported for File");
			}

			Dictionary<XmlDocument, object> evtOnBeforeCopydata = new Dictionary<XmlDocument, object>();
			evtOnBeforeCopydata.Add(inDom, null);
			// onBeforeCopy handlers get the request document as the key of the data dictionary, so
			// they can change the request before CopyItemExInternal reads it.
			CCO.ServerEvents.Execute(itemType, "onBeforeCopy", EventSpecificData.None, evtOnBeforeCopydata, true);

			CopyItemExInternal(inDom, responseDom);
			if (XML.HasAnyFault(responseDom))
			{
				throw new InnovatorServerException(responseDom);
			}

			XmlElement copiedItemElem = CCO.XML.GetNotNullResponseItem(responseDom);
			// The id read here is the fresh id that CopyItemExInternal gave the root. The donor's
			// id is paired with it at the end for the after-copy handlers.
			CopiedItemInfo itemInfo = new CopiedItemInfo(copiedItemElem.GetAttribute("id"), itemType);
			// add 'locked_by_id' attribute to the item element
			if (lockNewItem)
			{
				// This only marks the XML with the current user as locker. The lock reaches the
				// database through ApplyItem_Internal below, and only when do_add is not "0".
				XML.SetItemProperty(copiedItemElem, "locked_by_id", CCO.Variables.GetUserID());
			}

			XmlDocument createdItemElem = CreateXMLDocument();
			// create new item
			if (addNewItem)
			{
				// make a full copy of the root create item element
				XML.CopyXmlDocument(createdItemElem, responseDom);
				// createdItemElem holds a copy of the planned item, so the apply request stays
				// separate from responseDom, which ApplyItem_Internal fills with its own result.
				CCO.ApplyItem.ApplyItem_Internal(createdItemElem, responseDom);
				if (XML.HasAnyFault(responseDom))
				{
					throw new InnovatorServerException(responseDom);
				}
			}

			// After this copy, createdItemElem holds either the applied result or, when do_add is
			// "0", the unapplied copy. OnAfterCopy receives it alongside responseDom.
			XML.CopyXmlDocument(createdItemElem, responseDom);

			CopiedItemsList copiedIds = new CopiedItemsList();
			copiedIds.Add(requestItemElem.GetAttribute("id"), itemInfo);
			CCO.ServerEvents.OnAfterCopy(itemType, createdItemElem, responseDom, copiedIds);
		}

		/// <summary>
		/// Builds an add request for a copy of the item without writing to the database. It gets
		/// the item with one level of relationships and strips History. It gives the root and each
		/// relationship a fresh id, keeping the old one in donor_id, and drops generated
		/// properties. It recursively copies dependent related items and relationship ItemTypes,
		/// repoints item references and makes keyed names unique. On a fault from any Get or nested
		/// copy it returns early, leaving the fault in responseDom.
		/// </summary>
		private void CopyItemExInternal(XmlDocument itemDom, XmlDocument responseDom)
		{
			int numericSuffix = 0;
			string newValue = null, origValue = null;
			XmlNode nameNode = null;
			ItemTypeInfo itemTypeElem = null;
			string propName = null;
			string itemTypeName = null;
			string tableName = null;
			string dataSource = null;
			InnovatorDataSet dataSet = null;
			IInnovatorDatabase dbConnection = InnDatabase;
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();

			XmlElement reqItemElem = CCO.XML.GetNotNullRequestItem(itemDom);
			string itemId = reqItemElem.GetAttribute("id");
			string itemType = reqItemElem.GetAttribute("type");

			XmlDocument newItemDom = CreateXMLDocument();
			// The type and id are escaped for the attributes. levels='1' limits the Get to the
			// item and its direct relationships, so deeper items are reached only through the
			// recursive calls below.
			newItemDom.LoadXml("<Item type='" + CCO.XML.EscapeXmlAttribute(itemType) + "' id='" + CCO.XML.EscapeXmlAttribute(itemId) + "' language='*' levels='1' />");
			GetItemInternal(newItemDom, responseDom);
			if (XML.HasAnyFault(responseDom))
			{
				return;
			}

			int i = 0;
			XmlElement itemElem = null, rootItemElem = CCO.XML.GetNotNullResponseItem(responseDom);
			XmlNodeList itemElems = null;
			XmlElement historyElem;
			// History relationships are removed before ids are reassigned, so they are neither
			// renumbered nor sent in the add request.
			foreach (XmlElement item in rootItemElem.SelectNodes("Relationships/Item[@type='History']"))
			{
				historyElem = item;
				itemElem = historyElem;

				itemElem.ParentNode.RemoveChild(itemElem);
			}
			// donor_id keeps the source id of every element. The reference repointing further down
			// finds the copy of a referenced item by searching for this attribute.
			rootItemElem.SetAttribute("donor_id", rootItemElem.GetAttribute("id"));
			rootItemElem.SetAttribute("id", CCO.Utilities.NewId());

			foreach (XmlElement item in rootItemElem.SelectNodes("Relationships/Item"))
			{
				itemElem = item;
				itemElem.SetAttribute("donor_id", itemElem.GetAttribute("id"));
				itemElem.SetAttribute("id", CCO.Utilities.NewId());
			}

			XmlNamespaceManager xmlNamespaceMgr = new XmlNamespaceManager(rootItemElem.OwnerDocument.NameTable);
			xmlNamespaceMgr.AddNamespace("i18n", "http://www.aras.com/I18N");

			// These properties are stripped from every element in the main loop, so the add
			// request carries no values for them.
			List<string> autoGenPropertiesNames = new List<string>(new string[] { "created_on", "created_by_id", "modified_on", "modified_by_id", "current_state", "state", "locked_by_id", "is_current", "major_rev", "minor_rev", "is_released", "not_lockable", "css", "release_date", "effective_date", "superseded_date" });

			// Property relationships named after any entry in this list, or in the generated list,
			// are replaced below by a bare element that carries only the name, the new id and the
			// donor id.
			List<string> safeProps = new List<string>(new [] {  "label", "id", "source_id", "related_id", "behavior", "sort_order", "generation", "new_version", "config_id", "keyed_name" });
			List<string> importProps = new List<string>();
			importProps.AddRange(safeProps);
			importProps.AddRange(autoGenPropertiesNames);
			itemElems = rootItemElem.SelectNodes("Relationships/Item");

			// Index -1 stands for the root item, so the root and then each relationship selected
			// just above go through the same processing.
			for (i = -1; i <= itemElems.Count - 1; i++)
			{
				if (i == -1)
				{
					itemElem = rootItemElem;
				}
				else
				{
					itemElem = (XmlElement)itemElems[i];
				}

				string nextItemType = itemElem.GetAttribute("type");
				string nextItemName = XML.GetNodeElement(itemElem, "name");

				// Views are always dropped; Alias relationships are dropped only when the item
				// being copied is a User.
				if (nextItemType == "View" || (nextItemType == "Alias" && itemType == "User"))
				{
					//don't add Views and Alias of Users
					itemElem.ParentNode.RemoveChild(itemElem);
				}
				else if (nextItemType == "Property" && importProps.Contains(nextItemName))
				{
					// modify ID and Donor ID so the property is recognized as new and references are updated
					string donorId = itemElem.GetAttribute("donor_id");
					// The fresh id assigned above becomes the id of the replacement element, while
					// donor_id still points at the source property.
					string newId = itemElem.GetAttribute("id");
					// create a replacement element with unique new ID and old Donor ID, put it in the place
					// of the property returned by Get that copies donor's ID, keeping the original for a while
					// to use it for amending references in properties
					StringBuilder sb = new StringBuilder();
					sb.AppendFormat("<Item type='Property' id='{0}' donor_id='{1}'>",
					                                  newId, donorId);
					sb.AppendFormat("<name>{0}</name>",
					                                  nextItemName);
					sb.Append("</Item>");
					XmlDocument propItemDoc = XML.CreateNewXMLDocument();
					propItemDoc.LoadXml(sb.ToString());
					// The minimal element is built in its own document and then imported, because
					// a node can be inserted only into the document that owns it.
					XmlElement propItemElem = (XmlElement)itemElem.OwnerDocument.ImportNode(propItemDoc.DocumentElement, true);
					itemElem.ParentNode.ReplaceChild(propItemElem, itemElem);
					itemElem = propItemElem;
				}

				// Every remaining element, root included, becomes an add with loaded, levels and
				// isTemp set, which marks the whole tree as a new item.
				itemElem.SetAttribute("action", "add");
				itemElem.SetAttribute("loaded", "1");
				itemElem.SetAttribute("levels", "1");
				itemElem.SetAttribute("isTemp", "1");

				foreach (string propName_loopVariable in autoGenPropertiesNames)
				{
					propName = propName_loopVariable;
					//Remove non-$safeProps from result Item
					XML.RemoveItemProperty(itemElem, propName);
				}

				// A related item whose type is dependent is copied as well. The recursive call
				// returns the copy in responseDom; the copy is marked as locked by the current
				// user and replaces the original related item inside this relationship.
				if (itemElem.SelectSingleNode("related_id/Item/@type") != null)
				{
					string relatedTypeName = itemElem.SelectSingleNode("related_id/Item/@type").InnerText;
					itemTypeElem = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, relatedTypeName);

					if (itemTypeElem.Is_dependent)
					{
						XmlElement depElem = (XmlElement) itemElem.SelectSingleNode("related_id/Item");
						// newItemDom is reused as the request of the nested copy, because the root
						// request was already consumed by the Get above.
						newItemDom.LoadXml(string.Concat("<Item type='", depElem.GetAttribute("type"), "' id='", depElem.GetAttribute("id"), "' />"));

						CopyItemExInternal(newItemDom, responseDom);
						if (XML.HasAnyFault(responseDom))
						{
							return;
						}

						XML.SetItemProperty(CCO.XML.GetNotNullResponseItem(responseDom), "locked_by_id", CCO.Variables.GetUserID());
						depElem.ParentNode.ReplaceChild(CCO.XML.GetNotNullResponseItem(responseDom).CloneNode(true), depElem);
					}
				}

				// For a RelationshipType, the relationship_id text is cleared and the ItemType it
				// named is copied recursively into a reset responseDom. That copy is locked by the
				// current user and nested as the new value of relationship_id.
				if (nextItemType == "RelationshipType")
				{
					string relationshipId = XML.GetNodeElement(itemElem, "relationship_id");
					nameNode = itemElem.SelectSingleNode("relationship_id");
					nameNode.InnerText = "";
					newItemDom.LoadXml("<Item type='ItemType' id='" + relationshipId + "' />");
					responseDom.LoadXml("<Item />");
					CopyItemExInternal(newItemDom, responseDom);
					if (XML.HasAnyFault(responseDom))
					{
						return;
					}

					XML.SetItemProperty(CCO.XML.GetNotNullResponseItem(responseDom), "locked_by_id", CCO.Variables.GetUserID());

					nameNode.AppendChild(nameNode.OwnerDocument.ImportNode(CCO.XML.GetNotNullResponseItem(responseDom), true));
				}

				// The type is looked up from each element rather than from the root, because
				// relationships have their own types and tables. tableName feeds the uniqueness
				// queries below.
				itemTypeElem = CCO.Cache.GetItemTypeFromCache(itemElem);
				itemTypeName = itemTypeElem.Name;
				tableName = InnDatabase.GetTableName(itemTypeElem.Instance_data);

				// For File copies, server_id is set to the source file id kept in donor_id.
				if (itemTypeName == "File")
				{
					//update 'SERVER_ID'
					XML.SetItemProperty(itemElem, "server_id", itemElem.GetAttribute("donor_id"));
				}

				PropertiesList props = itemTypeElem.GetProperties(CCO.Cache);
				for (int j = 0; j <= props.Count - 1; j++)
				{
					PropertyInfo propInfo = props[j];
					propName = propInfo.Name;

					// id and config_id are left as they are. Other item-typed properties are
					// repointed, and label or keyed properties (except generation and
					// classification) get a unique copy name.
					if ((!string.Equals(propName, "id", StringComparison.OrdinalIgnoreCase)
					     && (!string.Equals(propName, "config_id", StringComparison.OrdinalIgnoreCase))))
					{
						if (propInfo.Data_type == InnovatorDataType.item_)
						{
							string originalReference = XmlProxy.GetNodeElement(itemElem, propName);
							if (!string.IsNullOrEmpty(originalReference))
							{
								// The search covers the whole document. A reference to any element
								// copied in this call, such as a relationship pointing at the
								// root, is switched to that element's new id; references to items
								// outside the copy keep their value.
								XmlElement candidate = (XmlElement) rootItemElem.SelectSingleNode("//Item[@donor_id='" + originalReference + "']");
								if (candidate != null)
								{
									string newReference = candidate.GetAttribute("id");
									// Update item references with the new ID.
									XML.SetItemProperty(itemElem, propName, newReference);
								}
							}
						}
						else if (propName == "label" || propInfo.Is_keyed && propInfo.Name != "generation" && propInfo.Name != "classification")
						{
							// A multilingual label prefers the i18n child for English and falls
							// back to the plain element when there is none.
							if (propName == "label" && propInfo.Data_type == InnovatorDataType.ml_string_)
							{
								nameNode = itemElem.SelectSingleNode("i18n:" + propName + "[@xml:lang = 'en']", xmlNamespaceMgr);
								if (nameNode == null)
								{
									nameNode = itemElem.SelectSingleNode(propName);
								}
							}
							else
							{
								nameNode = itemElem.SelectSingleNode(propName);
							}

							// More than one child means the property holds a nested item rather
							// than text, so no copy name is made for it.
							if (nameNode != null && nameNode.ChildNodes.Count <= 1)
							{
								/* do we have a keyed value? */
								if (propInfo.Data_type == InnovatorDataType.string_ || propInfo.Data_type == InnovatorDataType.ml_string_)
								{
									// ml is true when the selected node carries the i18n prefix.
									// It decides below whether the text of the language node or
									// the plain property is read and written.
									bool ml = Aras.VisualBasic.CompilerServices.Operators.CompareString(nameNode.Prefix, "i18n", false) == 0;
									if (propName == "label" && ml)
									{
										origValue = XML.GetNodeElement(itemElem, "i18n:" + propName + "[@xml:lang = 'en']", xmlNamespaceMgr);
									}
									else
									{
										origValue = XML.GetNodeElement(itemElem, propName);
									}

									// Tries names until the table has no row with that value in
									// the column. For "Pump", "Copy of Pump" is queried first; if
									// it exists, "Copy (2) of Pump" is tried, then "Copy (3) of
									// Pump", and so on. checked makes the counter throw on
									// overflow instead of wrapping.
									numericSuffix = 1;
									newValue = "Copy of ";

									dataSource = "SELECT id FROM " + tableName + " WHERE " + propName + "=@name";

									parameters.Clear();
									// The candidate name is passed as a parameter; only the table
									// and column names are concatenated into the query.
									parameters.Add("@name", InnovatorDataType.string_, newValue + origValue);

									dataSet = dbConnection.ExecuteSelectCommand(dataSource, parameters);

									while (!dataSet.Eof)
									{
										numericSuffix = checked((numericSuffix + 1));
										newValue = "Copy (" + Aras.VisualBasic.CompilerServices.Conversions.ToString(numericSuffix) + ") of ";
										dataSource = "SELECT id FROM " + tableName + " WHERE " + propName + "=@name";
										parameters[0].Value = newValue + origValue;
										dataSet = dbConnection.ExecuteSelectCommand(dataSource, parameters);
									}

									if (propName == "label" && ml)
									{
										nameNode.InnerText = newValue + origValue;
									}
									else
									{
										XML.SetItemProperty(itemElem, propName, newValue + origValue);
									}
								}
							}
						}
					}
				}
			}

			// create new DOM with an Envelope node and a copy of the root node inside
			XmlElement outputElement = CCProxy.MakeBordersInternal(responseDom);
			// MakeBordersInternal resets responseDom to an envelope, so the root element is
			// imported into the reset document before it is appended.
			outputElement.AppendChild(responseDom.ImportNode(rootItemElem, true));
		}

		/// <summary>
		/// Entry point with default options: it fires events, checks add permission and may return
		/// the full copied item.
		/// </summary>
		public void CopyItem2Internal(XmlDocument itemDom, XmlDocument responseDom)
		{
			CopyItem2Internal(itemDom, new CopyItemOptions(), responseDom, true, true);
		}

		/// <summary>
		/// Copies every item named by the request's id or idlist, in a fixed order. Read permission
		/// (and, with events, add permission) is checked first, and the private overload only plans
		/// SQL. The planned statements then run as the secured user. Only after that are
		/// lifecycles, keyed names, workflows, history and after-copy handlers applied to the new
		/// rows. With fireEvent false, onBeforeCopy, onAfterCopy and the add-permission check are
		/// skipped.
		/// </summary>
		internal void CopyItem2Internal(XmlDocument itemDom, CopyItemOptions options, XmlDocument responseDom, bool doGetItem, bool fireEvent)
		{
			XmlElement reqItemElem = CCO.XML.GetNotNullRequestItem(itemDom);

			ItemTypeInfo reqItemType = CCO.Cache.GetItemTypeFromCache(reqItemElem);
			string reqItemTypeName = reqItemType.Name;
			if (reqItemTypeName == "ItemType")
			{
				throw new NotImplementedException("CopyAsNew not implemented for ItemType");
			}

			// A false argument keeps doGetItem false; otherwise the request element decides.
			doGetItem = doGetItem ? Utilities.DoGetItemIsTrue(reqItemElem) : false;

			string[] idlist = CCO.Utilities.GetIdsToProcess(CCO.ErrorLookup, reqItemElem, reqItemType);
			Permissions.PermissionsInfo2AddRelationship srcPermInfo = null;
			// For relationships that take their access from the source item, the checks below use
			// that source. The source type comes from the RelationshipType, or from the request's
			// source_type if the RelationshipType has none.
			if (reqItemType.IsRelationshipAndUseSrcAccess)
			{
				RelationshipTypeInfo rel = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Id, reqItemType.Id);
				string srcTypeName = rel.Source_id;
				if (string.IsNullOrEmpty(srcTypeName))
				{
					srcTypeName = XML.GetNodeElement(reqItemElem, "source_type");
				}
				srcPermInfo = new Permissions.PermissionsInfo2AddRelationship(XML.GetNodeElement(reqItemElem, "source_id"), srcTypeName);
			}
			CCO.Permissions.CheckPermissions(reqItemType, idlist, PermissionType.can_get, srcPermInfo);
			if (fireEvent)
			{
				CCO.Permissions.CheckPermissions(reqItemType, idlist, PermissionType.can_add, srcPermInfo);
			}

			// execute methods
			Dictionary<XmlDocument, object> evtOnBeforeCopydata = new Dictionary<XmlDocument, object>();
			evtOnBeforeCopydata.Add(itemDom, null);

			/* FileContainerItems for a File Container should not be copied, but onBeforeRemove should be fired for it. (Defect# 73095) */
			ItemTypeInfo fileContainerItemsType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "FileContainerItems");
			// True when the requested type is listed among the polymorphic sources of
			// FileContainerItems. Such copies get the container handlers even without server
			// events.
			bool isSourceIdNameIsFileContainerType = Array.IndexOf(reqItemType.Morphae_source_ids, fileContainerItemsType.Id) != -1 ;
			
			if (fireEvent)
			{
				CCO.ServerEvents.Execute(reqItemType, "onBeforeCopy", EventSpecificData.None, evtOnBeforeCopydata, true);
			}
			else if (isSourceIdNameIsFileContainerType)
			{
				FileContainerItemsOnBeforeAdd onBeforeAdd = new FileContainerItemsOnBeforeAdd(CCO);
				onBeforeAdd.Main(itemDom, null, null);
			}

			// The root's original and copied-as values are carried from the options into the
			// shared list that every recursive copy adds to.
			CopiedItemsList copiedItems = new CopiedItemsList();
			copiedItems.RootItemOriginalId = options.RootItemOriginalId;
			copiedItems.RootItemCopiedAs = options.RootItemCopiedAs;

			List<SqlWithParameters> sqLs = new List<SqlWithParameters>();

			CopyItemOptions cio = new CopyItemOptions();
			cio.CopyConfigId = options.CopyConfigId;
			cio.PredefinedSourceId = options.PredefinedSourceId;
			cio.CopyRelatedItem = options.CopyRelatedItem;
			// lock_related must be exactly "1" for copied dependent related items to be locked.
			cio.LockRelatedItem = string.Equals(reqItemElem.GetAttribute("lock_related"), "1", StringComparison.Ordinal);
			// Files are never locked. For other types, an absent or empty do_lock locks the copy,
			// and a present do_lock locks only when it is "1": "" gives true, "1" gives true, "0"
			// gives false.
			cio.LockItem = Aras.VisualBasic.CompilerServices.Operators.CompareString(reqItemType.Name, "File", false) != 0 && (!string.IsNullOrEmpty(reqItemElem.GetAttribute("do_lock")) ?
				Aras.VisualBasic.CompilerServices.Operators.CompareString(reqItemElem.GetAttribute("do_lock"), "1", false) == 0
				                                                                                                    : true);
			// With useInputProperties="1", string properties given on the request element replace
			// the copied values of the top-level rows.
			if (reqItemElem.GetAttribute("useInputProperties") == "1")
			{
				cio.RootItemOriginal = reqItemElem;
			}
			
			
		    // The overload fills sqLs and copiedItems and returns a map from source id to new id
		    // for the requested items. Nothing has been written to the database yet.
		    Dictionary<string, string> copiedItemsIDs = CopyItem2Internal(reqItemType, idlist, cio, copiedItems, sqLs, ref responseDom);

			if (XML.HasAnyFault(responseDom))
			{
				throw new InnovatorServerException(responseDom);
			}

			// copiedIdList keeps the request order: with idlist "A,B" it holds the new ids of A
			// and B at indexes 0 and 1. The indexer throws if an id is missing from the map.
			string[] copiedIdList = new string[idlist.Count()];
			int intRow = 0;
			for (intRow = 0; intRow <= idlist.Count() - 1; intRow++)
			{
				string id = idlist[intRow];
				string copiedId = copiedItemsIDs[id];
				copiedIdList[intRow] = copiedId;
			}

			// All planned statements run in plan order as the secured user, and dependencies were
			// appended before the rows that refer to them. The finally block ends secured mode
			// even if a statement throws.
			InnDatabase.BeginExecuteAsSecuredUser();
			try
			{
				// go over all INSERT statements:
				for (intRow = 0; intRow <= sqLs.Count - 1; intRow++)
				{
					SqlWithParameters SQLParameters = sqLs[intRow];
					// actually execute them:
					InnovatorDBCommand dbCommand = InnDatabase.CreateCommand(SQLParameters.Sql, SQLParameters.Parameters);
					dbCommand.ExecuteUpdater();
				}
			}
			finally
			{
				InnDatabase.StopExecuteAsSecuredUser();
			}

			// The requested items are added to copiedItems only when an equal entry is not already
			// there, so the lifecycle and history passes see every copy.
			for (intRow = 0; intRow <= idlist.Count() - 1; intRow++)
			{
				string id = idlist[intRow];
				string copiedId = copiedItemsIDs[id];
				var itemInfo = new CopiedItemInfo(copiedId, reqItemType);
				if (!copiedItems.ContainsValue(itemInfo)) copiedItems.Add(id,itemInfo );
			}

			// start life cycle and set ACLs.
			StartDefaultLifeCycleForCopy(copiedItems);

			// For File copies, FixFileLocated sets up the new file's Located rows and queues its
			// physical copy. A file already queued for rename in this instance stops the copy with
			// an ArgumentException.
			for (intRow = 0; intRow <= idlist.Count() - 1; intRow++)
			{
				string itemId = idlist[intRow];
				string newId = copiedItemsIDs[itemId];
				if (Aras.VisualBasic.CompilerServices.Operators.CompareString(reqItemType.Name, "File", false) == 0)
				{
					foreach (KeyValuePair<string, Dictionary<string, string[]>> kvp in _files2Renamedict)
					{
						Dictionary<string, string[]> attrs = kvp.Value;
						if (attrs.ContainsKey(itemId))
						{
							// "stop" if we attemp to Copy a File that was Renamed (... in the same transaction)
							string err = string.Format(CultureInfo.InvariantCulture, "An attemp to copy file (ID = {0}) after rename in the same transaction", itemId);
							throw new ArgumentException(err);
						}
					}

					XmlDocument newDom = CreateXMLDocument(),
					respDom = CreateXMLDocument();

					// respDom starts as the request's XML, so a Located relationship given on the
					// request decides the target vault. id and oldId tell FixFileLocated which
					// file is new and which is the source.
					respDom.LoadXml(reqItemElem.OuterXml);
					respDom.DocumentElement.SetAttribute("id", newId);
					respDom.DocumentElement.SetAttribute("oldId", itemId);
					CCO.ExportImport.FixFileLocated(respDom.DocumentElement);
					if (XML.HasAnyFault(newDom))
					{
						return;
					}
				}
			}
			string newReqItem = null;
			// One copy is addressed by id and several by idlist: new ids X and Y give
			// idlist='X,Y'.
			if (copiedIdList.Length == 1)
			{
                newReqItem = "<Item type='" + reqItemTypeName + "' id='" + string.Join(",", copiedIdList) + "' />";
			}
			else
			{
                newReqItem = "<Item type='" + reqItemTypeName + "' idlist='" + string.Join(",", copiedIdList) + "' />";
			}
			// Workflows are instantiated only for the requested items, not for copied
			// relationships or dependencies.
			for (int ri = 0; ri <= idlist.Count() - 1; ri++)
			{
				string id = idlist[ri];
				string copiedId = copiedItemsIDs[id];
				CCO.Workflow.InstantiateWorkflowIfRequired(reqItemType, copiedId);
			}

			//History 
			foreach (string key1 in copiedItems.Keys)
			{
				// Every copied item, including relationships and dependent items, gets an Add
				// entry in history.
				CopiedItemInfo historyItemInfo = copiedItems[key1];
				CCO.History.BeforeAction(HistorableActions.Add, historyItemInfo.ItemType, historyItemInfo.NewId);
				CCO.History.AfterAction(HistorableActions.Add, historyItemInfo.ItemType, historyItemInfo.NewId, null);
			}

			// With events, or for container types, the new items are read back into responseDom.
			// onAfterCopy handlers then receive that document together with the copied-items list.
			if (fireEvent || isSourceIdNameIsFileContainerType)
			{
				// get the item to produce the output
				itemDom.LoadXml(newReqItem);
				GetItemInternal(itemDom, responseDom);
				if (XML.HasAnyFault(responseDom))
				{
					throw new InnovatorServerException(responseDom);
				}
			}
			if (fireEvent)
			{
				var  evtOnAfterCopyEventsData = new OnAfterCopyEventArgs(copiedItems);

				Dictionary<XmlDocument, object> evtdata = new Dictionary<XmlDocument, object>();
				evtdata.Add(responseDom, evtOnAfterCopyEventsData);
				evtOnBeforeCopydata = evtdata;

				CCO.ServerEvents.Execute(reqItemType, "onAfterCopy", EventSpecificData.OnAfterCopy, evtOnBeforeCopydata, true);
			}

			// The container after-copy handler runs at most once per call, when any copied item's
			// type is a FileContainerItems source. It is skipped when events were fired for a
			// requested type that is itself such a source.
			if (!isSourceIdNameIsFileContainerType || !fireEvent)
			{
				foreach (var copi in copiedItems)
				{
					var itemTypeInfo = copi.Value.ItemType;
					string[] morphSourceId = itemTypeInfo.Morphae_source_ids;
					if (Array.IndexOf(morphSourceId, fileContainerItemsType.Id) != -1)
					{
						FileContainerItemsOnAfterCopy onAfterCopy = new FileContainerItemsOnAfterCopy(CCO);
						OnAfterCopyEventArgs evtOnAfterCopyEventsData = new OnAfterCopyEventArgs(copiedItems);
						onAfterCopy.Main(null, null, evtOnAfterCopyEventsData);
						break;
					}
				}
			}

			// if there's no doGetItem
			if (!doGetItem)
			{
				// Without doGetItem, the caller gets only the stub Item with the type and the new
				// id or idlist.
				responseDom.LoadXml(newReqItem);
			}
			else
			{
				GetItemInternal(itemDom, responseDom);
			}
		}

		/// <summary>
		/// Groups the new ids by type name, so keyed names are rebuilt and default lifecycles set
		/// with one idlist request per type. A lifecycle fault is thrown as an exception.
		/// </summary>
		private void StartDefaultLifeCycleForCopy(Dictionary<string, CopiedItemInfo> dictIDs)
		{
			XmlDocument getLifIn = XML.CreateNewXMLDocument();
			XmlDocument getLifOut = XML.CreateNewXMLDocument();

			// {itemTypeName, List<copiedId>}
			var typeMoC = new Dictionary<string, List<string>>();

			foreach (var key in dictIDs.Keys)
			{
				var copiedItem = dictIDs[key];
				var copiedId = copiedItem.NewId;
				var itemTypeName = copiedItem.ItemType.Name;
				Utilities.AddValueToListDictionary(typeMoC, itemTypeName, copiedId);
			}
			foreach (string itemTypeName in typeMoC.Keys)
			{
				List<string> copiedIds = typeMoC[itemTypeName];
				var itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, itemTypeName);
				if (Utilities.IsRebuildKeyedNameRequired(CCO.Cache, itemType))
				{
					CCO.Utilities.RebuildKeyedName(CCO.Cache, InnDatabase, itemType, copiedIds.ToArray());
				}

				// Both documents are reloaded for each type, so getLifOut only ever holds the
				// result for the current type.
				getLifIn.LoadXml("<Item type='" + itemTypeName + "' idlist='" + string.Join(",", copiedIds.ToArray()) + "' />");
				getLifOut.LoadXml("<Item />");

				CCO.LifeCycle.SetDefaultLifecycle(ref getLifIn, ref getLifOut, true);
				if (XML.HasAnyFault(getLifOut))
				{
					throw new InnovatorServerException(getLifOut);
				}
			}
		}

		/// <summary>
		/// Plans the copy of the rows matching idlist without writing anything. Each source row
		/// yields one "INSERT INTO t (columns) SELECT expressions FROM t WHERE id=old" statement,
		/// preceded by the statements of the copies it depends on. copiedItems is shared across the
		/// recursion; it maps each source id to its copy, which stops repeated copies and lets
		/// references be rewritten. Returns a map from source id to new id, or null with a fault in
		/// responseDom.
		/// </summary>
		private Dictionary<string, string> CopyItem2Internal(ItemTypeInfo itemType, IList<string> idlist, CopyItemOptions copyItemOptions, CopiedItemsList copiedItems, ICollection<SqlWithParameters> sqLs, ref XmlDocument responseDom)
		{
			List<SqlWithParameters> localSQLs = new List<SqlWithParameters>();
			IInnovatorDatabase connection = CCO.DB.InnDatabase;
			ItemCriteria itemCriteria = new ItemCriteria(CCO.ErrorLookup, idlist);

			// newVersion is computed once from the copy options and used for every row.
			string newVersion = DB.EscapeString(itemType.GetNewVersionValueForNewItem(copyItemOptions));
			string firstRevision = CCO.Utilities.GetFirstRevision(itemType);

			if (itemType.Name == "RelationshipType")
			{
				throw new ArgumentException("RelationshipType cannot be copied", "itemType");
			}

			// Only item-typed and keyed columns are selected. Other columns are copied inside the
			// INSERT…SELECT itself and never read here.
			PropertiesList itemProps = itemType.GetProperties(CCO.Cache);
			List<string> relPropsNames = new List<string>();

			// get all the relationships in the properties and get each property's data
			for (int i = 0; i <= itemProps.Count - 1; i++)
			{
				PropertyInfo propInfo = itemProps[i];
				if (propInfo.Data_type == InnovatorDataType.item_ || propInfo.Is_keyed)
				{
					relPropsNames.Add(propInfo.Name);
				}
			}

			IInnovatorDatabase dbConnection = InnDatabase;
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add(itemCriteria.ParamName, itemCriteria.ParamType, itemCriteria.ParamValue);

			string tableName = dbConnection.GetTableName(itemType.Instance_data);
			string permissionTableName = dbConnection.GetTableName("Permission");
			// The criteria matches on id here; CopyRelationships later switches the same object to
			// source_id.
			itemCriteria.ColumnName = "id";
			// use the previously populated $relPropsNames collection to append the query
			string dataSource = String.Format(CultureInfo.InvariantCulture, @"SELECT {0}, (SELECT {1}(is_private,'0') FROM {2} WHERE id=t.permission_id) is_permission_private FROM {3} t WHERE {4}",
							string.Join(",", relPropsNames.ToArray()),
							dbConnection.sqlNull(),
							permissionTableName,
							tableName,
							itemCriteria.SqlClause);

			// The query also returns is_permission_private from the Permission row the item points
			// to. The function named by sqlNull turns a null there into '0'.
			InnovatorDataSet dataSet = dbConnection.ExecuteSelectCommand(dataSource, parameters);

			//FailIndicator
			if (dataSet.Eof)
			{
				// When no row matches, an item-not-found error naming the type and criteria is
				// thrown.
				throw ItemNotFoundException.Create(CCO.ErrorLookup, new FailedItemDetails(itemType.Name, itemCriteria));
			}

			Dictionary<string, string> copiedIds = new Dictionary<string, string>();
			List<string> autoGenPropsNames = new List<string>();
			bool copiedRowInserted = false;
			Dictionary<string, List<string>> autoGeneratedPropertiesValues = new Dictionary<string, List<string>>();
			Dictionary<string, string> paramNames = new Dictionary<string, string>();

			dataSet.MoveFirst();
			while (!dataSet.Eof)
			{
				string itemId = Aras.VisualBasic.CompilerServices.Conversions.ToString(dataSet["id", null]);

				// Each row gets its own parameter collection, because its INSERT is stored with
				// those parameters and run later. The expressions below refer to @curr_user_id and
				// the first-revision parameter by name.
				parameters = new InnovatorDBCommandParameterCollection();
				parameters.Add("@curr_user_id", InnovatorDataType.item_, CCO.Variables.GetUserID());
				string paramMajorRev = connection.GetUniqueParameterName("$t", "major_rev", parameters);
				parameters.Add(paramMajorRev, InnovatorDataType.string_, firstRevision);

				CopiedItemInfo copiedItemInfo;
				// An item already copied earlier in this operation, for example one reached twice
				// through references, reuses its new id and adds no second INSERT.
				if (copiedItems.TryGetValue(itemId, out copiedItemInfo))
				{
					copiedIds[itemId] = copiedItemInfo.NewId;
					dataSet.MoveNext();
					continue;
				}
				
				string candidatePId = null, permId = Aras.VisualBasic.CompilerServices.Conversions.ToString(dataSet["permission_id", null]);
				if (string.IsNullOrEmpty(permId))
				{
					candidatePId = null;
				}
				else
				{
					candidatePId = permId;
					// A private permission is copied too, and the new permission row's name is
					// then set to its own id by an UPDATE planned after that permission's INSERT.
					// A shared permission is referenced unchanged.
					if (Aras.VisualBasic.CompilerServices.Conversions.ToBoolean(dataSet["is_permission_private", false]))
					{
						// copy private permission too
						ItemTypeInfo pType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Permission");
						
						// The permission copy is never locked, keeps no config id and copies no
						// related items.
						CopyItemOptions cp = new CopyItemOptions { CopyConfigId = false, PredefinedSourceId = null, CopyRelatedItem = false, LockRelatedItem = false, LockItem = false };
						
						// The recursive call appends the permission's statements to localSQLs
						// first, so they run before this row's INSERT.
						Dictionary<string, string> newP = CopyItem2Internal(pType, new[] { permId }, cp, copiedItems, localSQLs, ref responseDom);
						if (newP != null)
						{
							candidatePId = newP[permId];
						}
						if (XML.HasAnyFault(responseDom))
						{
							return null;
						}
						dataSource = "UPDATE " + permissionTableName + " SET name=@new_perm_id WHERE id=@new_perm_id";
						InnovatorDBCommandParameterCollection localParameters = new InnovatorDBCommandParameterCollection();
						localParameters.Add("@new_perm_id", InnovatorDataType.item_, candidatePId);
						localSQLs.Add(new SqlWithParameters(dataSource, localParameters));
					}
				}

				// For relationships whose related type is dependent and CopyRelatedItem is set,
				// the related item is copied first. Update permission on it is required when its
				// copy is to be locked.
				if (itemType.Is_relationship)
				{
					RelationshipTypeInfo rel = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Id, itemType.Id);
					string srcType = rel.Related_id;
					string relSrcType = Aras.VisualBasic.CompilerServices.Conversions.ToString(dataSet["related_id", ""]);

					if (copyItemOptions.CopyRelatedItem && !string.IsNullOrEmpty(srcType) && !string.IsNullOrEmpty(relSrcType))
					{
						ItemTypeInfo relItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, srcType);
						if (relItemType.Is_dependent)
						{
							bool lockRelItem = false;
							if (copyItemOptions.LockRelatedItem)
							{
								CCO.Permissions.CheckPermissions(relItemType, new[] { relSrcType }, PermissionType.can_update);
								lockRelItem = true;
							}

							// The dependent copy inherits the related-item options and is locked
							// only when its update permission was checked above.
							CopyItemOptions depCp = new CopyItemOptions { CopyConfigId = false, PredefinedSourceId = null, CopyRelatedItem = copyItemOptions.CopyRelatedItem, LockRelatedItem = copyItemOptions.LockRelatedItem, LockItem = lockRelItem };

							CopyItem2Internal(relItemType, new[] { relSrcType }, depCp, copiedItems, localSQLs, ref responseDom);
							if (XML.HasAnyFault(responseDom))
							{
								return null;
							}
						}
					}
				}
				string newItemId = CCO.Utilities.NewId();
				// The new id is registered before the properties are processed. A property of this
				// row that refers to the row itself, or a later recursive copy that reaches it,
				// therefore resolves to this copy.
				copiedIds[itemId] = newItemId;
				copiedItems.Add(itemId, new CopiedItemInfo(newItemId, itemType));
				// get a parameter name for the item id and remember it for later use
				string paramOldItemId = connection.GetUniqueParameterName("$t", "old_item_id_unchangeable$", parameters);
				parameters.Add(paramOldItemId, InnovatorDataType.item_, itemId);
				paramNames.Add(itemId, paramOldItemId);
				string paramNewItemId = connection.GetUniqueParameterName("$t", "new_item_id", parameters);
				parameters.Add(paramNewItemId, InnovatorDataType.item_, newItemId);
				string paramPermId = connection.GetUniqueParameterName("$t", "new_perm_id", parameters);
				parameters.Add(paramPermId, InnovatorDataType.item_, candidatePId);

				// predefined source id for relationships (if any)
				string paramSrcId = null;
				// With a predefined source id, as set by CopyRelationships, source_id of the new
				// relationship points at the copy of the source item instead of the original.
				if (itemType.Is_relationship && !string.IsNullOrEmpty(copyItemOptions.PredefinedSourceId))
				{
					paramSrcId = connection.GetUniqueParameterName("$t", "predefined_src_id", parameters);
					parameters.Add(paramSrcId, InnovatorDataType.item_).Value = copyItemOptions.PredefinedSourceId;
				}

				// OnCopy receives the row, the new permission id and its command parameter, so
				// property handlers can work with the copy's permission.
				OnPropertyCopyEventData propCopyData = new OnPropertyCopyEventData();
				propCopyData.CopiedItems = copiedItems;
				propCopyData.ItemType = itemType;
				propCopyData.NewPermissionId = candidatePId;
				propCopyData.RecordSet = dataSet;
				propCopyData.DbConnection = dbConnection;
				propCopyData.CommandParameter = parameters[paramPermId];

				List<string> autoGenPropertiesValues = new List<string>();

				for (int i = 0; i <= itemProps.Count - 1; i++)
				{
					PropertyInfo prop = itemProps[i];
					string newPropValue = null;
					string propName = prop.Name;

					// Only properties whose OnCopy returns true get a column. newPropValue holds
					// an SQL expression, not a value: a column name copies the source column, a
					// parameter name inserts a new value, and literals such as null or 1 are
					// written as they are. For example, name gives "name" and id gives the new-id
					// parameter.
					if (prop.OnCopy(propCopyData, ref newPropValue))
					{
						InnovatorDataType dataType = prop.Data_type;

						if (string.Equals(propName, "id", StringComparison.Ordinal))
						{
							newPropValue = paramNewItemId;
						}
						else if (string.Equals(propName, "is_current", StringComparison.Ordinal))
						{
							newPropValue = "1";
						}
						else if (string.Equals(propName, "created_on", StringComparison.Ordinal) || string.Equals(propName, "modified_on", StringComparison.Ordinal) || string.Equals(propName, "pending_date", StringComparison.Ordinal))
						{
							newPropValue = dbConnection.sqlNow();
						}
						else if (string.Equals(propName, "release_date", StringComparison.Ordinal) || string.Equals(propName, "effective_date", StringComparison.Ordinal) || string.Equals(propName, "superseded_date", StringComparison.Ordinal))
						{
							newPropValue = "null";
						}
						else if (string.Equals(propName, "created_by_id", StringComparison.Ordinal) || string.Equals(propName, "modified_by_id", StringComparison.Ordinal))
						{
							newPropValue = "@curr_user_id";
						}
						else if (string.Equals(propName, "locked_by_id", StringComparison.Ordinal))
						{
							// LockItem true locks the copy for the current user; false writes
							// null.
							newPropValue = copyItemOptions.LockItem ? "@curr_user_id" : "null";
						}
						else if (string.Equals(propName, "new_version", StringComparison.Ordinal))
						{
							newPropValue = newVersion;
						}
						else if (string.Equals(propName, "generation", StringComparison.Ordinal))
						{
							newPropValue = "1";
						}
						else if (string.Equals(propName, "config_id", StringComparison.Ordinal))
						{
							// With CopyConfigId, the copy keeps the source's config_id column;
							// otherwise it starts its own configuration, with config_id equal to
							// its new id.
							newPropValue = copyItemOptions.CopyConfigId ? "config_id" : paramNewItemId;
						}
						else if (string.Equals(propName, "major_rev", StringComparison.Ordinal))
						{
							// major_rev restarts at the type's first revision, through the
							// parameter added for each row.
							newPropValue = paramMajorRev;
						}
						else if (string.Equals(propName, "keyed_name", StringComparison.Ordinal))
						{
							// "keyed_name" is always overwritten if SetItemProperties was called in the isnert/update/delete cycle, so we don't need to waste DB time to save it,
							// it also contains an expression that we would have to adapt by copying the component items:
							// we write the new id in it so there is no constraint violation:
							newPropValue = paramNewItemId;
						}
						else if (string.Equals(propName, "classification", StringComparison.Ordinal))
						{
							newPropValue = propName;
						}
						else if (Aras.VisualBasic.CompilerServices.Operators.CompareString(propName, "source_id", false) == 0 && itemType.Is_relationship && !string.IsNullOrEmpty(copyItemOptions.PredefinedSourceId))
						{
							newPropValue = paramSrcId;
						}
						else if (dataType == InnovatorDataType.item_)
						{
							// simple references:
							string propValue = Aras.VisualBasic.CompilerServices.Conversions.ToString(dataSet[propName, ""]);
							if (!string.IsNullOrEmpty(propValue))
							{
								// A reference to the row itself points to the row's own copy.
								if (Aras.VisualBasic.CompilerServices.Operators.CompareString(propValue, itemId, false) == 0)
								{
									newPropValue = paramNewItemId;
								}
								else
								{
									string propDataSource = prop.Data_source;
									string paramPropVal = connection.GetUniqueParameterName("$t", "param_" + propName, parameters);

									// A reference to a dependent type is copied along (or reused,
									// if already copied) when CopyRelatedItem is set. Every other
									// reference is passed as a parameter with its old value, which
									// the final pass may still switch to a copy's id.
									if (!string.IsNullOrEmpty(propDataSource))
									{
										ItemTypeInfo propItemType = CCO.Cache.TryGetItemTypeFromCache(CriteriaType.Id, propDataSource);
										if (propItemType != null 
											&& propItemType.Is_dependent 
											&& copyItemOptions.CopyRelatedItem)
										{
											string cpOfPropItemId = null;
											if (!copiedItems.ContainsKey(propValue))
											{
												// A dependent copy made for a property reference is
												// never locked.
												CopyItemOptions depCp = new CopyItemOptions {CopyConfigId = false, PredefinedSourceId = null, CopyRelatedItem = copyItemOptions.CopyRelatedItem, LockRelatedItem = copyItemOptions.LockRelatedItem, LockItem = false};
												
												Dictionary<string, string> newIdForPropItem = CopyItem2Internal(propItemType, new [] {propValue}, depCp, copiedItems, localSQLs, ref responseDom);
												if (newIdForPropItem != null)
												{
													cpOfPropItemId = newIdForPropItem[propValue];
												}
												if (XML.HasAnyFault(responseDom))
												{
													return null;
												}
											} else
											{
												cpOfPropItemId = copiedItems[propValue].NewId;
											}
											parameters.Add(paramPropVal, InnovatorDataType.item_, cpOfPropItemId);
											newPropValue = paramPropVal;
										}
										else
										{
											parameters.Add(paramPropVal, InnovatorDataType.item_, propValue);
											newPropValue = paramPropVal;
										}
									}
									else
									{
										parameters.Add(paramPropVal, InnovatorDataType.item_, propValue);
										newPropValue = paramPropVal;
									}
								}
							}
							else
							{
								// An empty reference copies the source column unchanged.
								newPropValue = propName;
							}
						}
						else if (dataType == InnovatorDataType.sequence_)
						{
							// Each copy draws the next value of the sequence named in the
							// property's data source. A null value ends the copy with a fault in
							// responseDom and a null result.
							PropertyInfo psInfo = CCO.Cache.GetPropertyInfoFromCache(itemType.Id, propName);
							string seqName = psInfo.Data_source;
							string newSeqValue = dbConnection.GetNextSequenceValue("id", seqName);
							if (newSeqValue == null)
							{
								string errDetail = CCO.ErrorLookup.Lookup("CopyItemEx2_NewSequenceValueNotCreated");
								XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errDetail, "GetNextSequenceValue for sequence with id " + seqName + " returned Nothing");
								return null;
							}
							string paramSeqVal = connection.GetUniqueParameterName("$t", "seq", parameters);
							parameters.Add(paramSeqVal, InnovatorDataType.string_, newSeqValue);
							newPropValue = paramSeqVal;
						}
						else
						{
							string originalPropValue = null;
							// RootItemOriginal is set only in the options of the top-level call.
							// Input overrides therefore never reach permissions, dependent items
							// or relationships, whose options are built without it.
							if (copyItemOptions.RootItemOriginal != null)
							{
								originalPropValue = CCO.XML.GetItemProperty(copyItemOptions.RootItemOriginal, prop.Name);
							}

							if (dataType == InnovatorDataType.string_ && !string.IsNullOrEmpty(originalPropValue))
							{
								// An override is tested against the property's pattern before it
								// is used.
								Utilities.TestForPatternMistmatch(CCO.ErrorLookup, itemType, prop, originalPropValue);
								string paramOriginalValue = connection.GetUniqueParameterName("$t", "orig_prop", parameters);
								parameters.Add(paramOriginalValue, InnovatorDataType.string_, originalPropValue);
								newPropValue = paramOriginalValue;
							}
							else if (prop.Is_keyed)
							{
								if (dataType == InnovatorDataType.string_)
								{
									// Uses the same naming loop as the XML copy: "Copy of X", then
									// "Copy (2) of X", and so on until the column has no match.
									// Unlike that loop, this counter is unchecked.
									string paramKeyedNameProp = connection.GetUniqueParameterName("$t", "keyed_prop", parameters);
									string newKeyedPropValue = Aras.VisualBasic.CompilerServices.Conversions.ToString(dataSet[propName, ""]);
									int numericSuffix = 1;
									string newName = "Copy of ";
									dataSource = "SELECT [ID] FROM " + tableName + " WHERE " + propName + "=@name";
									InnovatorDBCommandParameterCollection nameParameters = new InnovatorDBCommandParameterCollection();
									nameParameters.Add("@name", InnovatorDataType.string_, newName + newKeyedPropValue);

									InnovatorDataSet nameDataSet = dbConnection.ExecuteSelectCommand(dataSource, nameParameters);

									while (!nameDataSet.Eof)
									{
										numericSuffix = (numericSuffix + 1);
										newName = "Copy (" + Aras.VisualBasic.CompilerServices.Conversions.ToString(numericSuffix) + ") of ";
										nameParameters[0].Value = newName + newKeyedPropValue;
										nameDataSet = dbConnection.ExecuteSelectCommand(dataSource, nameParameters);
									}

									newKeyedPropValue = newName + newKeyedPropValue;
									parameters.Add(paramKeyedNameProp, dataType, newKeyedPropValue);
									newPropValue = paramKeyedNameProp;
								}
								else
								{
									// dataTypes like BOOLEAN and FLOAT, we just save the plain value (it cannot have constraint violations,
									// only DTD violations like non-unique conjunction of non-null attribute values,
									// and the function of DTD is to guarantee KeyedName construction):
									newPropValue = propName;
								}
							}
							else
							{
								// properties that cannot be changed due to violation of constraints
								// (unique key that we can't create unique values for, assuming that configId is an exception):
								newPropValue = propName;
							}
						}

						// collect the column names only once (from the first inserted row)
						if (!copiedRowInserted)
						{
							// Column names are collected from the first row only, so every row
							// must yield values for the same properties in the same order for the
							// INSERT lists to line up.
							autoGenPropsNames.Add(propName);
						}
						autoGenPropertiesValues.Add(newPropValue);
					}
				}

				// dataSet advances before the INSERT is built; paramNames keeps the old-id
				// parameter that each row's WHERE clause needs.
				copiedRowInserted = true;
				autoGeneratedPropertiesValues.Add(itemId, autoGenPropertiesValues);
				dataSet.MoveNext();
				StringBuilder sb = new StringBuilder();
				// Produces, for example, INSERT INTO t (id, name, locked_by_id) (SELECT
				// newIdParam, name, null FROM t WHERE id=oldIdParam), where the parameter names
				// are those returned by GetUniqueParameterName for this row.
				sb.AppendFormat(CultureInfo.InvariantCulture, "INSERT INTO {0} ({1}) ", tableName, string.Join(", ", autoGenPropsNames));
				sb.AppendLine();
				sb.AppendFormat(CultureInfo.InvariantCulture, "(SELECT {1} FROM {0} WHERE id={2})", tableName, string.Join(", ", autoGenPropertiesValues), paramNames[itemId]);

				// add the update to the array:
				localSQLs.Add(new SqlWithParameters(sb.ToString(), parameters));
			}

			// Relationships are planned after every row of this call, so their INSERTs follow the
			// rows they hang from.
			CopyRelationships(itemType, dbConnection, itemCriteria, copiedItems, copyItemOptions, localSQLs);

			// Final pass: any item-typed parameter whose value is a source id now in copiedItems
			// is switched to that copy's id. This repoints references to items that were copied
			// later in the recursion. Parameters marked unchangeable$ keep the source id. The
			// statements then move to the caller's list in order.
			foreach(SqlWithParameters SQL in localSQLs)
			{
			    for (int i = 0; i <= SQL.Parameters.Count - 1; i++)
				{
			        InnovatorDBCommandParameter dbPram = SQL.Parameters[i];

					if (dbPram.DataType == InnovatorDataType.item_ && !dbPram.Name.Contains("unchangeable$"))
					{
						string paramValue = Aras.VisualBasic.CompilerServices.Conversions.ToString(dbPram.Value);
						if (copiedItems.ContainsKey(paramValue))
						{
							string relatedId = copiedItems[paramValue].NewId;
						
							dbPram.Value = relatedId;
						}
					}
				}
				sqLs.Add(SQL);
			}

			return copiedIds;
		}

		/// <summary>
		/// Finds the relationships of all copied sources with one UNION ALL query, keeping only
		/// current rows of versionable types. It copies them grouped by source and relationship
		/// type, each group with the source's new id as PredefinedSourceId. A nested fault is
		/// thrown as an exception.
		/// </summary>
		private void CopyRelationships(ItemTypeInfo itemType, IInnovatorDatabase connection, ItemCriteria itemCriteria, CopiedItemsList copiedItems, CopyItemOptions copyItemOptions, List<SqlWithParameters> localSQLs)
		{
			// This changes the criteria object the caller also holds, and it is not set back to
			// id.
			itemCriteria.ColumnName = "source_id";

			var dbCommandParameterCollection = new InnovatorDBCommandParameterCollection();
			dbCommandParameterCollection.Add(itemCriteria.ParamName, itemCriteria.ParamType, itemCriteria.ParamValue);
			dbCommandParameterCollection.Add("@is_current", InnovatorDataType.boolean_, "1");

			List<string> queryParts;

			RelTypesList relTypesList = CCO.Cache.GetRelTypesListFromCache(itemType.Id, true);
			if ((relTypesList != null) && (relTypesList.Count > 0))
			{
				queryParts = new List<string>(relTypesList.Count);
				for (int index = 0; index <= relTypesList.Count - 1; index++)
				{
					RelationshipTypeInfo rel = relTypesList[index];

					if (string.IsNullOrEmpty(rel.Source_id))
					{
						continue;
					}

					// Each part tags its rows with its relationship ItemType id through
					// @relship_idN, where N is the list index. With two types the parameters are
					// @relship_id0 and @relship_id1, so the grouping below knows which type every
					// row belongs to. Types with no source are skipped.
					String queryPart = String.Format(CultureInfo.InvariantCulture, " SELECT @relship_id{0} AS [relatedtypeid], [id], [related_id], [source_id] FROM {1} WHERE {2}",
									Aras.VisualBasic.CompilerServices.Conversions.ToString(index),
									connection.GetTableName(rel.Instance_data),
									itemCriteria.SqlClause);

					ItemTypeInfo relTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id,
					                                                      rel.Relationship_id);
					if (relTypeInfo.Is_versionable)
					{
						queryPart = queryPart + " AND [IS_CURRENT] = @is_current";
					}

					queryParts.Add(queryPart);
					dbCommandParameterCollection.Add("@relship_id" + Aras.VisualBasic.CompilerServices.Conversions.ToString(index), InnovatorDataType.item_, rel.Relationship_id);
				}

				if (queryParts.Count > 0)
				{
					IInnovatorDataSet relationshipRecords = connection.ExecuteSelectCommand(string.Join(" UNION ALL ", queryParts.ToArray()), dbCommandParameterCollection);

					// Maps a source item id to a relationship type id to the relationship ids
					// found, so each source/type pair becomes one recursive copy call.
					Dictionary<string, Dictionary<string, List<string>>> sourceItemId2RelatedItemTypIdAndRelId = new Dictionary<string, Dictionary<string, List<string>>>();
					while (!relationshipRecords.Eof)
					{
						string sourceItemId = Aras.VisualBasic.CompilerServices.Conversions.ToString(relationshipRecords["source_id"]);
						string relId = Aras.VisualBasic.CompilerServices.Conversions.ToString(relationshipRecords["id"]);
						string relatedItemTypeId = Aras.VisualBasic.CompilerServices.Conversions.ToString(relationshipRecords["relatedtypeid"]);
						Dictionary<string, List<string>> itemId2relatedtypIdAndRelId;
						if (!sourceItemId2RelatedItemTypIdAndRelId.TryGetValue(sourceItemId, out itemId2relatedtypIdAndRelId))
						{
							itemId2relatedtypIdAndRelId = new Dictionary<string, List<string>>();
							sourceItemId2RelatedItemTypIdAndRelId[sourceItemId] = itemId2relatedtypIdAndRelId;
						}
						Utilities.AddValueToListDictionary(itemId2relatedtypIdAndRelId, relatedItemTypeId, relId);
						relationshipRecords.MoveNext();
					}

					foreach (string sourceItemId in sourceItemId2RelatedItemTypIdAndRelId.Keys)
					{
						Dictionary<string, List<string>> itemId2relatedtypIdAndRelId = null;
						itemId2relatedtypIdAndRelId = sourceItemId2RelatedItemTypIdAndRelId[sourceItemId];
						foreach (string relatedId in itemId2relatedtypIdAndRelId.Keys)
						{
							List<string> relIds = null;
							relIds = itemId2relatedtypIdAndRelId[relatedId];
							// The source's new id is read from copiedItems; the indexer throws if
							// the source was not registered there.
							string predefinedSrcId = copiedItems[sourceItemId].NewId;
							ItemTypeInfo relatedType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relatedId);
							var cp = new CopyItemOptions
							{
								CopyConfigId = copyItemOptions.CopyConfigId,
								PredefinedSourceId = predefinedSrcId,
								CopyRelatedItem = copyItemOptions.CopyRelatedItem,
								LockRelatedItem = copyItemOptions.LockRelatedItem,
								LockItem = false
							};

							// Each group gets its own response document, and a fault in it becomes
							// an exception rather than a return value.
							XmlDocument spagResp = XML.CreateNewXMLDocument();

							CopyItem2Internal(relatedType, relIds, cp, copiedItems, localSQLs, ref spagResp);
							if (XML.HasAnyFault(spagResp))
							{
								throw new InnovatorServerException(spagResp);
							}

						}
					}
				}
			}
		}

		/// <summary>
		/// Internal implementation for ClonePhysicalFiles.
		/// </summary>
		internal void ClonePhysicalFiles(XmlDocument outDom)
		{
			// first initialize the OUT parameter and remove from it all existing nodes
			outDom.LoadXml("<empty />");

			// Nothing is sent when no File copy has queued a clone; outDom stays <empty />.
			if (_files2CloneDict.Count == 0)
			{
				// There are no files (at least for now) to clone
				return;
			}

			// vault connection string holds: UNC path (for SMB) or URL to the virtual file directory (for IIS)

			StringBuilder allFiles2Clone = new StringBuilder();
			StringBuilder allFiles2Delete = new StringBuilder();
			// Sends one CloneFile batch per vault key to that key's URL. The same loop builds the
			// matching DeleteClone batch, which is stored before sending so DeleteClonedFiles can
			// undo it. The loop stops at the first fault and leaves it in outDom.
			foreach (KeyValuePair<string, Dictionary<string, string[]>> kvp in _files2CloneDict)
			{
				allFiles2Clone.Clear();
				allFiles2Delete.Clear();
				string sourceVaultUrl = kvp.Key;

				// The key and each entry's source vault pass through TransformUrl with the current
				// server variables before they go into the request.
				string targetVaultUrl = CCO.Utilities.TransformUrl(sourceVaultUrl, CCO.ContextII.ServerVariables, true);

				// "oldFileId" can be used to get the source file: we need oldFileName and the vault URL
				// "newFileId" is the ID for newly created file: we need newFileName and the vault URL
				foreach (KeyValuePair<string, string[]> kvp2 in kvp.Value)
				{
					string newFileId = kvp2.Key;

					// The array layout follows FixFileLocated: index 0 is the new file name, 1 the
					// source vault URL, 2 the source file id and 3 the source file name.
					string[] arrNames = kvp2.Value;
					string oldFileName = arrNames[3];
					string sourceVaultUrl2 = CCO.Utilities.TransformUrl(arrNames[1], CCO.ContextII.ServerVariables, true);
					string oldFileId = arrNames[2];
					string newFileName = arrNames[0];

					// File names are escaped for XML before they are placed in the element text.
					allFiles2Clone.Append(string.Format(CultureInfo.InvariantCulture, "<Item type='File' action='{0}' oldId='{1}' newId='{2}'><source_vault>{3}</source_vault><target_vault>{4}</target_vault><old_file_name>{5}</old_file_name><new_file_name>{6}</new_file_name></Item>", "CloneFile", oldFileId, newFileId, sourceVaultUrl2, targetVaultUrl, CCO.XML.Escape4XML(oldFileName), CCO.XML.Escape4XML(newFileName)));
					allFiles2Delete.Append(string.Format(CultureInfo.InvariantCulture, "<Item type='File' action='{0}' oldId='{1}' newId='{2}' />", "DeleteClone", oldFileId, newFileId));
				}
				if (allFiles2Clone.Length > 0)
				{
					_clonedFilesDict.Add(sourceVaultUrl, CCO.XML.WrapInEnvelope("<DeleteClone>" + allFiles2Delete.ToString() + "</DeleteClone>"));
					CCO.Utilities.SendRequestToVaultServer(sourceVaultUrl, CCO.XML.WrapInEnvelope("<CloneFile>" + allFiles2Clone.ToString() + "</CloneFile>"), "CloneFile", outDom);

					if (XML.HasAnyFault(outDom))
					{
						break;
					}
				}

			}

		}

		/// <summary>
		/// Internal implementation for DeleteClonedFiles.
		/// </summary>
		internal void DeleteClonedFiles(XmlDocument outDom)
		{
			// first initialize the OUT parameter and remove from it all existing nodes
			outDom.LoadXml("<empty />");

			// if Clone hasn't been called - then there's nothing to do
			if (_files2CloneDict.Count == 0 || _clonedFilesDict.Count == 0)
			{
				// Both the queue and the recorded undo requests must be non-empty; otherwise
				// outDom is left as <empty />.
				return;
			}

			// vault connection string holds: UNC path (for SMB) or URL to the virtual file directory (for IIS)
			foreach (var kvp in _clonedFilesDict)
			{
				string currentVaultUrl = kvp.Key;
				string requestDeleteCloneVNode = kvp.Value;
				// Sends each stored DeleteClone request to the vault it was recorded for and stops
				// at the first fault.
				CCO.Utilities.SendRequestToVaultServer(currentVaultUrl, requestDeleteCloneVNode, "DeleteClone", outDom);

				if (XML.HasAnyFault(outDom))
				{
					break;
				}
			}
		}

		/// <summary>
		/// Internal implementation for RenamePhysicalFiles.
		/// </summary>
		public void RenamePhysicalFiles(XmlDocument outDom)
		{
			// outDom starts as an OK result and is overwritten by a vault's response once a
			// request is sent.
			XML.SetResultInternal(outDom, "OK");

			if (_files2Renamedict.Count == 0)
			{
				// There are no files (at least for now) to rename
				return;
			}
			CCO.Logger.debuglog("Vaults with files to rename", "count = " + Aras.VisualBasic.CompilerServices.Conversions.ToString(_files2Renamedict.Count));

			// Two batches are built per vault from the same entries: the request that is sent, and
			// its reverse with newName and oldName swapped, which is recorded as undo information.
			string requestRenameVNode = null, currentVaultUrl = null, escapedAttrNames = null;

			// vault connection string holds: UNC path (for SMB) or URL to the virtual file directory (for IIS)

			foreach (KeyValuePair<string, Dictionary<string, string[]>> kvp in _files2Renamedict)
			{
				currentVaultUrl = kvp.Key;
				escapedAttrNames = "";
				requestRenameVNode = "";

				// "oldFileId" can be used to get the source file: we need oldFileName and the vault URL
				// "newFileId" is the ID for renamed file: we need newFileName and the vault URL
				foreach (KeyValuePair<string, string[]> kvp2 in kvp.Value)
				{
					string id = kvp2.Key;

					string[] arrNames = kvp2.Value;
					// Both names are HTML-encoded before they are placed in attributes. With
					// arrNames ["a.txt","b.txt"], the request carries newName='b.txt'
					// oldName='a.txt', and the undo carries the opposite.
					string escapedOldName = Utilities.HtmlEncode(arrNames[0]);
					string escapedNewName = Utilities.HtmlEncode(arrNames[1]);

					requestRenameVNode += string.Format(CultureInfo.InvariantCulture, "<Item type='File' action='RenameFile' id='{0}' newName='{1}' oldName='{2}' />", id, escapedNewName, escapedOldName);
					escapedAttrNames += string.Format(CultureInfo.InvariantCulture, "<Item type='File' action='RenameFile' id='{0}' newName='{1}' oldName='{2}' />", id, escapedOldName, escapedNewName);
				}

				if (!string.IsNullOrEmpty(requestRenameVNode))
				{
					requestRenameVNode = CCO.XML.WrapInEnvelope("<RenameFile>" + requestRenameVNode + "</RenameFile>");
					escapedAttrNames = CCO.XML.WrapInEnvelope("<RenameFile>" + escapedAttrNames + "</RenameFile>");
					// undo information
					_renamedfilesdict.Add(currentVaultUrl, escapedAttrNames);
					CCO.Utilities.SendRequestToVaultServer(currentVaultUrl, requestRenameVNode, "RenameFile", outDom);

					if (XML.HasAnyFault(outDom))
					{
						break;
					}
				}

			}
		}
		/// <summary>
		/// Internal implementation for RestoreRenamedFiles.
		/// </summary>
		public void RestoreRenamedFiles(XmlDocument outDom)
		{
			// Replays every recorded reverse request vault by vault, stopping at the first fault.
			// outDom keeps the last response, or OK when nothing is recorded.
			XML.SetResultInternal(outDom, "OK");
			CCO.Logger.debuglog("Vaults with files to undo rename", "count = " + Aras.VisualBasic.CompilerServices.Conversions.ToString(_renamedfilesdict.Count));

			// vault connection string holds: UNC path (for SMB) or URL to the virtual file directory (for IIS)
			foreach (KeyValuePair<string, string> kvp in _renamedfilesdict)
			{
				string currentVaultUrl = kvp.Key;
				string requestRenameVNode = kvp.Value;
				CCO.Utilities.SendRequestToVaultServer(currentVaultUrl, requestRenameVNode, "RenameFile", outDom);

				if (XML.HasAnyFault(outDom))
				{
					break;
				}
			}
		}
		

		/// <summary>
		/// Internal implementation for ExportItemType.
		/// </summary>
		/// <param name="inDom"></param>
		/// <param name="outDom"></param>
		internal void ExportItemType(XmlDocument inDom, XmlDocument outDom)
		{
			// Exports the requested item and what it references into outDom under one AML root.
			// With save_to_files set to "1" or "yes", each top-level Item is also written to its
			// own file.
			XmlElement requestItemElem = CCO.XML.GetNotNullRequestItem(inDom);
		
			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(requestItemElem);
			string itemId = CCO.XML.GetNotEmptyId(requestItemElem);
			string itemTypeName = itemType.Name;

			outDom.LoadXml("<AML/>");
			string path = null, subpath = null;
			XmlDocument subOut = CreateXMLDocument();

			string saveToFileSetting = requestItemElem.GetAttribute("save_to_files");
			bool saveToFiles = Aras.VisualBasic.CompilerServices.Operators.CompareString(saveToFileSetting, "1", false) == 0 || string.Equals(saveToFileSetting, "yes", StringComparison.Ordinal);

			// ids collects every exported id followed by a comma; the recursive exporters consult
			// it so that no item is exported twice.
			string ids = "";
			ExportNextItem(itemTypeName, itemId, ref ids, outDom);
			if (XML.HasAnyFault(outDom))
			{
				return;
			}
			
			// if there's no file output, return
			if (!saveToFiles)
			{
				return;
			}

			// save the exported documents into files
			XmlNode amlNode = outDom.SelectSingleNode("//AML");
			// get the name from Identity
			requestItemElem =  (XmlElement) amlNode.SelectSingleNode("Item[@id='" + itemId + "']");
			string varName = XML.GetNodeElement(requestItemElem, "name");
			// by default, variable name will consist of type name + name
			if(!string.IsNullOrEmpty(varName))
			{
				// The folder name is the type, the cleaned name and the id: an Identity named "R&D
				// Team" with id X gives Identity_R_D Team_X.
				varName = itemTypeName + "_" +  KeyedNameReplaceRegex.Replace(varName, "_");
			}
			else
			{
				varName = itemTypeName;
			}
			// append id
			varName = varName + "_" + itemId;
			// Create a folder at server side and save each item in a separate file
			path = Utilities.ServerMapPath("Logs") + @"\\" + varName;
			// The folder is made under the server's Logs path, and is reused when it already
			// exists.
			if (!Directory.Exists(path))
			{
				Directory.CreateDirectory(path);
			}

			foreach (XmlElement iItem in amlNode.SelectNodes("Item"))
			{
				requestItemElem = iItem;
				// Each file is named type_keyedname_id.xml, with the keyed name cleaned by the
				// same pattern; an item without keyed_name gets type_id.xml.
				varName = XML.GetNodeElement(requestItemElem, "keyed_name");
				if(!string.IsNullOrEmpty(varName))
				{
					varName = KeyedNameReplaceRegex.Replace(varName, "_") + "_";
				}
				// append id
				varName = varName + requestItemElem.GetAttribute("id");
				// finally, use the full name to get a name for the file
				subpath = requestItemElem.GetAttribute("type") + "_" + varName + ".xml";
				subOut.LoadXml(requestItemElem.OuterXml);
				if (!string.IsNullOrEmpty(subpath))
				{
					subOut.Save(path + @"\\" + subpath);
				}
			}
		}

		/// <summary>
		/// Replaces each character other than ASCII letters, digits, underscore, hyphen,
		/// parentheses and whitespace with an underscore: "A/B:1" becomes "A_B_1".
		/// </summary>
		private static readonly System.Text.RegularExpressions.Regex KeyedNameReplaceRegex = new System.Text.RegularExpressions.Regex(@"[^a-z_\-\(\)0-9\s]",System.Text.RegularExpressions.RegexOptions.Compiled|System.Text.RegularExpressions.RegexOptions.IgnoreCase);

		/// <summary>
		/// Internal helper for ExportItemType.
		/// </summary>
		/// <param name="itemTypeName"></param>
		/// <param name="itemId"></param>
		/// <param name="ids"></param>
		/// <param name="amlDom"></param>
		private void ExportNextItem(string itemTypeName, string itemId, ref string ids, XmlDocument amlDom)
		{
			// Exports one item into the AML element of amlDom, recursing into Methods of Field
			// Events, referenced items and relationship properties. Each item is inserted as the
			// first child, so an item inserted after its references appears before them. A Get
			// fault replaces all of amlDom with the fault.
			XmlElement amlElem = (XmlElement)amlDom.SelectSingleNode("//AML");
			
			XmlDocument reqDom = XML.CreateNewXMLDocument();
			XmlDocument exportDom = XML.CreateNewXMLDocument();
			XmlElement reqItemElem = reqDom.CreateElement("Item");

			reqDom.AppendChild(reqItemElem);
			reqItemElem.SetAttribute("type", itemTypeName);
			reqItemElem.SetAttribute("id", itemId);
			reqItemElem.SetAttribute("export", "add");

			// expand is the depth handed to GetItemForExport: 2 for ItemType, Permission and Life
			// Cycle Map, 5 for Workflow Map and Form, and 1 otherwise. Identity also gets
			// expand='1' on the request.
			byte expand = 0;
			if ((Aras.VisualBasic.CompilerServices.Operators.CompareString(itemTypeName, "ItemType", false) == 0) || (Aras.VisualBasic.CompilerServices.Operators.CompareString(itemTypeName, "Permission", false) == 0) || (Aras.VisualBasic.CompilerServices.Operators.CompareString(itemTypeName, "Life Cycle Map", false) == 0))
			{
				expand = 2;
			}
			else if ((Aras.VisualBasic.CompilerServices.Operators.CompareString(itemTypeName, "Workflow Map", false) == 0) || (Aras.VisualBasic.CompilerServices.Operators.CompareString(itemTypeName, "Form", false) == 0))
			{
				expand = 5;
			}
			else if (Aras.VisualBasic.CompilerServices.Operators.CompareString(itemTypeName, "Identity", false) == 0)
			{
				// do not export built-in identities skip is_alias
				expand = 1;
				XmlElement outItemElem = CCO.XML.GetNotNullRequestItem(reqDom);
				outItemElem.SetAttribute("expand", "1");
			}
			else
			{
				expand = 1;
			}

			// do export item
			CCO.GetItem.GetItemForExport(reqDom.DocumentElement, -1, expand, exportDom);
		
			if (XML.HasAnyFault(exportDom))
			{
				amlDom.LoadXml(exportDom.DocumentElement.OuterXml);
				return;
			}

			// Each Method named by a Field Event under a Field is exported through its own AML
			// document and put at the front of the output.
			XmlNodeList propItems = exportDom.SelectNodes(@"//Relationships/Item[@type='Field']/Relationships/Item[@type='Field Event']/related_id");

			XmlDocument outDom = XML.CreateNewXMLDocument();
			XmlNode nextItem = null;
			string propItemId = null;
			foreach (XmlElement iItem2 in propItems)
			{
				nextItem = iItem2;
				propItemId = nextItem.InnerText;

				outDom.LoadXml("<AML />");
				ExportNextItem("Method", propItemId, ref ids, outDom);
				XmlElement methodElem = (XmlElement)outDom.SelectSingleNode("//Item[@type='Method']");
				if (methodElem != null)
				{
					amlElem.InsertBefore(amlElem.OwnerDocument.ImportNode(methodElem, true), amlElem.FirstChild);
				}
			}
			XmlElement subItem = CCO.XML.GetNotNullResponseItem(exportDom);
			// The exported item becomes a merge, while relationships get create in
			// ProcessNextRelationships and inline references get create in ProcessNextItem.
			subItem.SetAttribute("action", "merge");

			// Every id in the exported tree is recorded, so later references to any of them are
			// not exported again.
			foreach (XmlElement iSubItem in exportDom.SelectNodes("//Item"))
			{
				ids = ids + iSubItem.GetAttribute("id") + ",";
			}

			// Alias identities and the World identity are not written to the output, though their
			// ids are already recorded in ids.
			if( string.Equals(itemTypeName, "Identity", StringComparison.Ordinal) 
				&& (string.Equals("1", XML.GetNodeElement(subItem, "is_alias"), StringComparison.Ordinal) 
				|| string.Equals(XML.GetNodeElement(subItem, "name"), CCO.Utilities.GetIdentityNameByIdentityId(SysIdentities.World), StringComparison.Ordinal)))
			{
				return;
			}

			// Handle item itself:
			ProcessNextItem(itemTypeName, ref ids, ref subItem, ref amlDom);

			if (XML.HasAnyFault(amlDom))
			{
				return;
			}

			// Handle Relships:
			ProcessNextRelationships(itemTypeName, ref ids, ref subItem, ref amlDom);

			if (XML.HasAnyFault(amlDom))
			{
				return;
			}

			amlElem.InsertBefore(amlElem.OwnerDocument.ImportNode(subItem, true), amlElem.FirstChild);
		}

		/// <summary>
		/// Goes through the item, sequence and list properties present on nextItem. The referenced
		/// Sequence, List or item is exported unless its id already appears in ids, and an item
		/// reference is replaced by an inline create Item holding the target's required and keyed
		/// properties. config_id, permission_id and data_source are never followed.
		/// </summary>
		private void ProcessNextItem(string itemTypeName, ref string ids, ref XmlElement nextItem, ref XmlDocument amlDom)
		{
			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, itemTypeName);
			PropertiesList itemProps = itemType.GetProperties(CCO.Cache);
			string propName = null;
			InnovatorDataType propType = InnovatorDataType.undefined;
			string propDs = null;
			PropertyInfo prop = null;
			string propItemTypeName = "";
			string propItemId = null;
			ItemTypeInfo propItemType = null;
			XmlDocument newDom  = XML.CreateNewXMLDocument();
			XmlDocument outDom = XML.CreateNewXMLDocument();
			string select = "";
			PropertiesList propProps = null;
			PropertyInfo propPropInfo = null;
			
			for (int i = 0; i <= itemProps.Count - 1; i++)
			{
				// loop thru each item prop
				prop = itemProps[i];
				propType = prop.Data_type;
				propName = prop.Name;
				
				if (!(propType == InnovatorDataType.item_ || propType == InnovatorDataType.sequence_ || propType == InnovatorDataType.list_ || propType == InnovatorDataType.filter_list_ || propType == InnovatorDataType.color_list_))
				{
					// var props with types other than item, seq, list etc dont have IDs
					continue;
				}
				
				if (nextItem.SelectSingleNode(propName) == null)
				{
					continue;
				}
				
				// get the id of item prop
				propItemId = XML.GetNodeElement(nextItem, propName);
				
				// Sequences and lists are identified by the property's data source rather than by
				// the stored value; an item property without a data source is skipped.
				switch (propType)
				{
					case InnovatorDataType.sequence_:
						{
							propItemTypeName = "Sequence";
							propItemId = prop.Data_source;
							break;
						}
					case InnovatorDataType.item_:
						{
							propDs = prop.Data_source;
							if (!string.IsNullOrEmpty(propDs))
							{
								propItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, propDs);
								propItemTypeName = propItemType.Name;
							}
							else
							{
								propItemId = "";
							}
							break;
						}
					case InnovatorDataType.list_:
					case InnovatorDataType.filter_list_:
					case InnovatorDataType.color_list_:
						{
							propItemTypeName = "List";
							propItemId = prop.Data_source;
							break;
						}
				}
				
				if (string.IsNullOrEmpty(propItemId))
				{
					continue;
				}

				if (!(Aras.VisualBasic.CompilerServices.Operators.CompareString(propName, "config_id", false) == 0 || Aras.VisualBasic.CompilerServices.Operators.CompareString(propName, "permission_id", false) == 0 || Aras.VisualBasic.CompilerServices.Operators.CompareString(propName, "data_source", false) == 0))
				{
					// The check is a substring test on the comma-separated ids string.
					if (Microsoft.VisualBasic.Strings.InStr(ids, propItemId, Microsoft.VisualBasic.CompareMethod.Binary) <= 0)
					{
						ExportNextItem(propItemTypeName, propItemId, ref ids, amlDom);
					}
					
					if (propType == InnovatorDataType.item_)
					{
						propItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, propItemTypeName);
						propProps = propItemType.GetProperties(CCO.Cache);
						for (int j = 0; j <= propProps.Count - 1; j++)
						{
							propPropInfo = propProps[j];
							if (propPropInfo.Is_required || propPropInfo.Is_keyed)
							{
								if (!string.IsNullOrEmpty(select))
								{
									select = select + ",";
								}
								select = select + propPropInfo.Name;
							}
						}
						// The inline Item is fetched with only the required and keyed properties
						// named in select, and nested as the first child of the emptied property.
						newDom.LoadXml("<Item type='" + propItemTypeName + "' id='" + propItemId + "' action='create' />");

						if (!string.IsNullOrEmpty(select))
						{
							newDom.DocumentElement.SetAttribute("select", select);
						}

						CCO.GetItem.GetItemForExport(newDom.DocumentElement, -1, 0, outDom);
						if (XML.HasAnyFault(outDom))
						{
							return;
						}

						// The property text is cleared first, so the nested Item takes the place
						// of the id.
						XML.SetItemProperty(nextItem, propName, "");
						nextItem.SelectSingleNode(propName).InsertBefore(nextItem.OwnerDocument.ImportNode(CCO.XML.GetNotNullResponseItem(outDom), true), nextItem.SelectSingleNode(propName).FirstChild);
					}
				}
			}
		}

		/// <summary>
		/// For an Identity, Member relationships to alias identities are removed, except those
		/// whose related name is one of the listed administrator names. Every remaining
		/// relationship becomes a create and has its references processed by ProcessNextItem.
		/// </summary>
		private void ProcessNextRelationships(string itemTypeName, ref string ids, ref XmlElement nextItem, ref XmlDocument amlDom)
		{
			XmlElement relItem = null;
			if (Aras.VisualBasic.CompilerServices.Operators.CompareString(itemTypeName, "Identity", false) == 0)
			{
				foreach (XmlElement item in nextItem.SelectNodes(@"Item/Relationships/Item[@type='Member' and related_id/Item/(string(is_alias)='1' and not(name='Innovator Admin' or   name='Vault Admin' or   name='Super User' or   name='Admin,Innovator' or   name='Admin,Vault' or   name='User,Super'))]"))
				{
					relItem = item;
					relItem.ParentNode.RemoveChild(relItem);
				}
			}
			foreach (XmlElement item in nextItem.SelectNodes("Relationships/Item"))
			{
				relItem = item;
				relItem.SetAttribute("action", "create");
				ProcessNextItem(relItem.GetAttribute("type"), ref ids, ref relItem, ref amlDom);
			}
		}

		/// <summary>
		/// Returns the URL patterns of the vaults holding the file; with nonStaleOnly, only Located
		/// rows of the highest file_version count. Finding no vault at all throws.
		/// </summary>
		internal List<string> GetAllFileVaults(string fileId, bool nonStaleOnly)
		{

			List<string> allVaults = new List<string>();
			string dataSource;
			InnovatorDataSet dataSet;
			
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, fileId);
            string locatedTableName = InnDatabase.GetTableName("Located");
            string vaultTableName = InnDatabase.GetTableName("Vault");

			if (nonStaleOnly)
			{
				dataSource = @"
SELECT vault_url_pattern 
FROM   " + vaultTableName + @"
WHERE  id IN (SELECT related_id 
              FROM   " + locatedTableName + @"
              WHERE  source_id = @id 
                     AND vault_url_pattern IS NOT NULL 
                     AND file_version = (SELECT MAX(file_version) 
                                         FROM   " + locatedTableName + @"
                                         WHERE  source_id = @id)) ";
			}
			else
			{
				dataSource = @"
SELECT vault_url_pattern 
FROM   " + vaultTableName + @"
WHERE  id IN (SELECT related_id 
              FROM   " + locatedTableName + @"
              WHERE  source_id = @id) 
       AND vault_url_pattern IS NOT NULL ";
			}
			
			dataSet = InnDatabase.ExecuteSelectCommand(dataSource, parameters);
			
			//FailIndicator
			if (dataSet.Eof)
			{
				XmlDocument authorFaultDetailDOM = XML.CreateNewXMLDocument();
				XML.SetErrorMessage(authorFaultDetailDOM, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("AddFileToClone_FailedToFindVault", fileId), "No vault for the File (id=" + fileId + ") found");
				throw new InnovatorServerException(authorFaultDetailDOM);
			}
			
			while (!dataSet.Eof)
			{
				allVaults.Add(Aras.VisualBasic.CompilerServices.Conversions.ToString(dataSet["vault_url_pattern"]));
				dataSet.MoveNext();
			}
			
			return allVaults;
			
		}
		
		internal string GetNonStaleVault(string fileId, XmlDocument outDom)
		{
			return GetNonStaleVault(fileId, outDom, false);
		}

		/// <summary>
		/// Picks one vault that holds the latest version of the file: the user's default vault if
		/// it is among them, otherwise the first row that TOP (1) returns. needId selects the
		/// vault's id instead of its URL pattern. outDom is cleared first; when no vault is found
		/// it receives a fault and "" is returned.
		/// </summary>
		internal string GetNonStaleVault(string fileId, XmlDocument outDom, bool needId)
		{
			string ret = string.Empty;
			outDom.RemoveAll();
			string dataSource = null;
			InnovatorDatabase conn = InnDatabase;

			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@fid", InnovatorDataType.item_, fileId);
			parameters.Add("@uid", InnovatorDataType.item_, CCO.Variables.GetUserID());

			//  For the current file version, obtain a list of Vaults.
			//  Select the intersection of that list with the Vaults having the current user's 
			//  DefaultVault ID.  Choose the first Vault out of the result set.
			//  If no such Vault exists, then remove the user constaint and choose the first Vault
			//  from the remaining set.

			string vaultTableName = InnDatabase.GetTableName("Vault");
			string locatedTableName = InnDatabase.GetTableName("Located");
			string userTableName = InnDatabase.GetTableName("User");

			string vaultColumnToLoad;
			if (!needId)
			{
				vaultColumnToLoad = "vault_url_pattern";
			}
			else
			{
				vaultColumnToLoad = "id";
			}

			// Because of the NOT EXISTS, the second half of the UNION applies only when the first
			// finds nothing. Both halves use @fid for the file and @uid for the user.
			dataSource = "SELECT " + vaultTableName + "." + vaultColumnToLoad + " FROM " + locatedTableName + " INNER JOIN " + vaultTableName + " on " + vaultTableName + ".id = " + locatedTableName + ".related_id " + " WHERE " + locatedTableName + ".source_id=@fid AND " + locatedTableName + ".file_version = ( SELECT max(" + locatedTableName + ".file_version) FROM " + locatedTableName + " WHERE " + locatedTableName + ".source_id=@fid) AND " + locatedTableName + ".related_id = (SELECT default_vault from " + userTableName + " WHERE id=@uid) " + "UNION " + " SELECT TOP (1) " + vaultTableName + "." + vaultColumnToLoad + " FROM " + locatedTableName + " INNER JOIN " + vaultTableName + " on " + vaultTableName + ".id = " + locatedTableName + ".related_id " + " WHERE " + locatedTableName + ".source_id=@fid AND " + locatedTableName + ".file_version = ( SELECT max(" + locatedTableName + ".file_version) FROM " + locatedTableName + " WHERE " + locatedTableName + ".source_id=@fid) AND NOT EXISTS " + " (SELECT related_id FROM " + locatedTableName + " WHERE " + locatedTableName + ".source_id=@fid AND " + locatedTableName + ".file_version = ( SELECT max(" + locatedTableName + ".file_version) FROM " + locatedTableName + " WHERE " + locatedTableName + ".source_id=@fid) AND " + locatedTableName + ".related_id = (SELECT default_vault from " + userTableName + " WHERE id=@uid))";

			InnovatorDataSet dataSet = conn.ExecuteSelectCommand(dataSource, parameters);
			if (dataSet.Eof)
			{
				XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("AddFileToClone_FailedToFindVault", fileId), "No non-stale vault for the File (id=" + fileId + ") found");
			}
			else
			{
				ret = Aras.VisualBasic.CompilerServices.Conversions.ToString(dataSet[vaultColumnToLoad]);
			}

			return ret;
		}

		/// <summary>
		/// Reads the current user's default vault as id or URL pattern. outDom is cleared first;
		/// when the user has none it gets a fault and "" is returned.
		/// </summary>
		internal string GetUserDefaultVault(XmlDocument outDom, bool needId)
		{
			string ret = string.Empty;
			outDom.RemoveAll();
			string dataSource = null;
			InnovatorDatabase conn = InnDatabase;

			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@id", InnovatorDataType.item_, CCO.Variables.GetUserID());

			string vaultColumnToLoad;
			if (!needId)
			{
				vaultColumnToLoad = "vault_url_pattern";
			}
			else
			{
				vaultColumnToLoad = "id";
			}

			dataSource = "SELECT " + vaultColumnToLoad + " FROM " + InnDatabase.GetTableName("Vault") + " WHERE id = ( SELECT default_vault FROM " + InnDatabase.GetTableName("User") + " WHERE id=@id )";

			InnovatorDataSet dataSet = conn.ExecuteSelectCommand(dataSource, parameters);
			if (dataSet.Eof)
			{
				XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("NoDefaultVaultFound"), "The user does not have a default vault set.");
			}
			else
			{
				ret = Aras.VisualBasic.CompilerServices.Conversions.ToString(dataSet[vaultColumnToLoad]);
			}

			return ret;
		}

		internal string GetFileName(ItemTypeInfo fileItemTypeInfo, string fileId)
		{
			IInnovatorDataSet dataSet = DB.GetItemInfoFromDatabase(CCO.DB.InnDatabase, CCO.ErrorLookup, fileItemTypeInfo, new[] { "filename" }, new ItemCriteria(CCO.ErrorLookup, "id", new[] { fileId }));

			return Aras.VisualBasic.CompilerServices.Conversions.ToString(dataSet["filename", ""]);
		}

		internal string GetVaultUrl(string vaultId)
		{
			ItemTypeInfo vaultTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Vault");

			// VAULT_URL_PATTERN is requested and read back under the name vault_url_pattern.
			IInnovatorDataSet dataSet = DB.GetItemInfoFromDatabase(InnDatabase, CCO.ErrorLookup, vaultTypeInfo, new[] { "VAULT_URL_PATTERN" }, new ItemCriteria(CCO.ErrorLookup, "id", new[] { vaultId }));

			return Aras.VisualBasic.CompilerServices.Conversions.ToString(dataSet["vault_url_pattern", ""]);
		}

		/// <summary>
		/// Makes the new File keep exactly one Located row, for the vault named on the item's
		/// Located relationship or else the user's default vault. It then queues the physical copy
		/// from a vault that holds the latest version of the source file (oldId). Every failure is
		/// thrown as an exception.
		/// </summary>
		internal void FixFileLocated(XmlElement item)
		{
			string vaultId = null;

			XmlDocument authorFaultDetailDOM = XML.CreateNewXMLDocument();

			// The vault may come either as a nested Item or as plain id text.
			XmlNode vaultNode = item.SelectSingleNode("Relationships/Item[@type='Located']/related_id");
			if (vaultNode != null)
			{
				XmlElement vaultElement = (XmlElement)vaultNode.SelectSingleNode("Item");
				if (vaultElement != null)
				{
					vaultId = vaultElement.GetAttribute("id");
				}
				else
				{
					vaultId = vaultNode.InnerText;
				}
			}
			else
			{
				// use the default vault
				vaultId = GetUserDefaultVault(authorFaultDetailDOM, true);
				if (XML.HasAnyFault(authorFaultDetailDOM))
				{
					throw new InnovatorServerException(authorFaultDetailDOM);
				}
			}

			string fileId = item.GetAttribute("id");
			GetAllLocatedOfTheFile(fileId, authorFaultDetailDOM);
			if (XML.HasAnyFault(authorFaultDetailDOM))
			{
				throw new InnovatorServerException(authorFaultDetailDOM);
			}

			string requestItemParam = null;
			XmlDocument requestItem = null;
			XmlNodeList allLocated = authorFaultDetailDOM.SelectNodes("//Item[@type='Located']");
			bool foundLocatedForTheVault = false;
			// Deletes every Located row for another vault, and every row after the first for the
			// target vault, so at most one remains.
			foreach (XmlNode locatedItem in allLocated)
			{
				string rVaultId = null;

				XmlNode rVaultNode = locatedItem.SelectSingleNode("related_id");
				XmlElement rVaultElement = (XmlElement)rVaultNode.SelectSingleNode("Item");
				if (rVaultElement != null)
				{
					rVaultId = rVaultElement.GetAttribute("id");
				}
				else
				{
					rVaultId = rVaultNode.InnerText;
				}

				// if Located for different vault is found - remove it so it doesn't confuse us
				if (string.Compare(rVaultId, vaultId, StringComparison.Ordinal) != 0 || foundLocatedForTheVault)
				{
					requestItemParam = string.Format(CultureInfo.InvariantCulture, @"<Item type='Located' action='delete' id='{0}'/>", ((XmlElement)locatedItem).GetAttribute("id"));
					requestItem = XML.CreateNewXMLDocument();
					requestItem.LoadXml(requestItemParam);
					CCO.ApplyItem.ApplyItem_Internal(requestItem, authorFaultDetailDOM);

					if (XML.HasAnyFault(authorFaultDetailDOM))
					{
						throw new InnovatorServerException(authorFaultDetailDOM);
					}
				}
				else
				{
					foundLocatedForTheVault = true;
				}
			}

			// The rows are read again after the deletes to see whether one for the target vault
			// survived; if none did, one is added.
			GetAllLocatedOfTheFile(fileId, authorFaultDetailDOM);
			if (XML.HasAnyFault(authorFaultDetailDOM))
			{
				throw new InnovatorServerException(authorFaultDetailDOM);
			}

			allLocated = authorFaultDetailDOM.SelectNodes(@"//Item[@type='Located']");
			// file is not Located in the vault - create a new Located
			if ((allLocated == null) || (allLocated.Count == 0))
			{
				requestItemParam = string.Format(CultureInfo.InvariantCulture, @"<Item type='Located' action='add'><source_id>{0}</source_id><related_id>{1}</related_id></Item>", fileId, vaultId);
				if (requestItem == null)
				{
					requestItem = XML.CreateNewXMLDocument();
				}
				requestItem.LoadXml(requestItemParam);
				CCO.ApplyItem.ApplyItem_Internal(requestItem, authorFaultDetailDOM);

				if (XML.HasAnyFault(authorFaultDetailDOM))
				{
					throw new InnovatorServerException(authorFaultDetailDOM);
				}
			}

			string oldId = item.GetAttribute("oldId");

			// The source file's content is taken from a vault that holds its latest version.
			string copyFileSourceVaultFound = GetNonStaleVault(oldId, authorFaultDetailDOM);
			if (XML.HasAnyFault(authorFaultDetailDOM))
			{
				throw new InnovatorServerException(authorFaultDetailDOM);
			}

			string vaultUrl = GetVaultUrl(vaultId);
			if (XML.HasAnyFault(authorFaultDetailDOM))
			{
				throw new InnovatorServerException(authorFaultDetailDOM);
			}

			// Get target file name 
			ItemTypeInfo itemTypeElem = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "File");

			string filename = GetFileName(itemTypeElem, fileId);
			if (XML.HasAnyFault(authorFaultDetailDOM))
			{
				throw new InnovatorServerException(authorFaultDetailDOM);
			}

			// Get source file name 
			string oldFilename = GetFileName(itemTypeElem, oldId);
			if (XML.HasAnyFault(authorFaultDetailDOM))
			{
				throw new InnovatorServerException(authorFaultDetailDOM);
			}

			// Entries are grouped by the target vault's URL; Add throws if this file id is already
			// queued for that vault.
			Dictionary<string, string[]> files2Clone;
			if (!_files2CloneDict.TryGetValue(vaultUrl, out files2Clone))
			{
				files2Clone = new Dictionary<string, string[]>();
				// also put this info somewhere on the class level
				// as we'll need to "delete" cloned files after import
				_files2CloneDict.Add(vaultUrl, files2Clone);
			}
			// now update the body of the dictionary
			// it contains a collection of modified file (ids)
			// as Keys and array of 4 items as a Value
			// items are:
			// 1. target file name
			// 2. source vault url
			// 3. source file Id
			// 4. source file name
			files2Clone.Add(fileId, new[] { filename, copyFileSourceVaultFound, oldId, oldFilename });
		}

		/// <summary>
		/// Gets the file's Located rows, with only file_version and related_id, into outDom.
		/// </summary>
		private void GetAllLocatedOfTheFile(string fileId, XmlDocument outDom)
		{
			XmlDocument itemDom = XML.CreateNewXMLDocument();
			itemDom.LoadXml(string.Concat("<Item type='Located' action='get' select='file_version, related_id'><source_id>", fileId, "</source_id></Item>"));
			GetItemInternal(itemDom, outDom);
		}

		#region Obsolete
		/// <summary>
		/// Marked obsolete as an error, so code calling it does not compile; the body always
		/// throws.
		/// </summary>
		[Obsolete("Obsolete starting from 11.0. Use 'ReplaceFile' action instead.", true)]
		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public void AddFileToRename(string fileId, string newFileName, XmlDocument resultDom)
		{
			throw new NotSupportedException();
		}
		
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId="0#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId="1#")]
		public void CopyItem(ref XmlDocument inDom, ref XmlDocument outDom)
		{
			// Forwards to CopyItemInternal; the ref parameters are not reassigned.
			CopyItemInternal(inDom, outDom);
		}

		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		public void CopyItemEx(ref XmlDocument itemDom, ref XmlDocument passedResponseDom)
		{
			// Unlike the other obsolete wrappers, this one rejects null documents before
			// forwarding.
			if (itemDom == null)
			{
				throw new ArgumentNullException("itemDom");
			}
			if (passedResponseDom == null)
			{
				throw new ArgumentNullException("passedResponseDom");
			}
			
			CopyItemExInternal(itemDom, passedResponseDom);
		}

		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		public void CopyItem2(ref XmlDocument itemDom, ref XmlDocument responseDom)
		{
			// Forwards with default options, events on and the usual read-back.
			CopyItem2Internal(itemDom, responseDom);
		}
		#endregion
	}
}
