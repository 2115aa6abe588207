/*
 * Holds the cached metadata of one item type, loaded from the database, and answers questions
 * about it for add, update, versioning, permission and query-building code. Create first reads the
 * item type row, then its can-add and lifecycle rows and its MORPHAE rows, and picks a subclass by
 * instance_data. The constructor copies those rows into fields and builds class-structure-keyed
 * lists. Its last step creates a VersioningDiscipline object, and every versioning call is
 * forwarded to it. Virtual hooks and server-event wrappers give subclasses places to add behavior.
 * The ORDER BY column list is computed on first use and kept for the life of the instance.
 */
namespace Aras.Server.Core
{
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Diagnostics.CodeAnalysis;
	using System.Globalization;
	using System.Linq;
	using System.Text;
	using Files;
	using System.Xml;
	using Aras.VisualBasic.CompilerServices;

  [Serializable]
	[SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
	public partial class ItemTypeInfo: Aras.IOME.ICacheable
	{
        /// <summary>
        /// StrTrue and StrFalse are the flag texts written for boolean attributes by AddAttribute.
        /// They are also the manual_versioning codes, where "0" means Automatic and "1" means
        /// Manual.
        /// </summary>
        private const string StrTrue = "1";
        private const string StrFalse = "0";

		private string _id;
		/// <summary>
		/// Both morphae arrays start empty rather than null. Is_used_in_polymorphic,
		/// PossibleIDsInPropertyDataSource and GetGuidsItemDependsOn can then read their lengths
		/// even when the constructor finds no MORPHAE rows.
		/// </summary>
		private string[] _morphaeSourceIds = new string[0];
		private string[] _morphaeRelatedIds = new string[0];
		/// <summary>
		/// The constructor sets this to AllItems and narrows it to ItemsInCurrentConfiguration only
		/// for types that are both versionable and relationships.
		/// </summary>
		private ItemsAffectedByFloating _itemsAffectedByFloating;
		private string _name;
		private string _label;
		private string _labelPlural;
		private string _openIcon;
		private string _closeIcon;
		private string _largeIcon;
		private string _revisions;
		private string _instanceData;
		private string _permissionId;
		/// <summary>
		/// Raw class structure text from the row. It is parsed into _classStructure and is also
		/// written back unchanged by GetInstanceContentAsXmlElement.
		/// </summary>
		private string _class_structure;
		private string _structureView;
		private string _keyedName;
		private string _defaultPermissionId;
		private ImplementationType _implementationType;
		private string _historyTemplateId;
		private bool _isVersionable;
		private bool _isDependent;
		private bool _core;
		private bool _isRelationship;
		private bool _hideWhereUsed;
		private VersioningDisciplineType _versioningDiscipline;
		private bool _versionItemOnPropertyFloat;
		private bool _unlockOnLogout;
		private bool _useSrcAccess;
		/// <summary>
		/// The SQL replaces a null DEFAULT_PAGE_SIZE with 0 before this field is read.
		/// GetInstanceContentAsXmlElement writes it out as text.
		/// </summary>
		private int _defaultPageSize;
		private bool _allowPrivatePermission;
		private bool _enforceDiscovery;
		private string _teamId;
		private ClassStructure _classStructure;
		/// <summary>
		/// Keyed by class path and filled from the i=0 rows of the lifecycle and can-add dataset.
		/// HasCanAdd looks up the identities allowed to add items of a given classification here.
		/// </summary>
		private ClassableStrings _canAddIdentityIDs;
		/// <summary>
		/// Keyed by class path and filled from the i=1 rows. Each classification's lifecycle map
		/// ids keep SORT_ORDER order, so GetDefaultLcMap can take the first one.
		/// </summary>
		private ClassableStrings _lcMapIDs;
		/// <summary>
		/// Assigned as the constructor's final step. Until then it is null, and the pass-through
		/// properties and methods that forward to it cannot be used.
		/// </summary>
		private VersioningDiscipline _myVersioningDiscipline;

		/// <summary>
		/// Null until GetListOfColumnsToOrderBy first runs. After that it holds the computed list
		/// for the lifetime of this instance, and nothing in this class resets it.
		/// </summary>
		private List<string> _orderBy;

	  internal bool Allow_private_permission
		{
			get { return _allowPrivatePermission; }
		}
		/// <summary>
		/// AllowUpdateWithoutLock, LockNewInstanceOnVersion and UnlockOldInstanceOnVersion read the
		/// versioning discipline object, so they are valid only after construction completes.
		/// </summary>
		internal bool AllowUpdateWithoutLock
		{
			get { return _myVersioningDiscipline.AllowUpdateWithoutLock; }
		}
		internal ClassStructure ClassStructure
		{
			get { return _classStructure; }
		}
		internal ItemsAffectedByFloating ItemsAffectedByFloating
		{
			get { return _itemsAffectedByFloating; }
		}
		internal string Default_permission_id
		{
			get { return _defaultPermissionId; }
			set { _defaultPermissionId = value; }
		}
		internal bool Enforce_Discovery
		{
			get { return _enforceDiscovery; }
		}

		internal string HistoryTemplateID
		{
			get { return _historyTemplateId; }
		}
		internal string Id
		{
			get { return _id; }
		}
		internal ImplementationType Implementation_type
		{
			get { return _implementationType; }
		}
		internal string Instance_data
		{
			get { return _instanceData; }
		}
		internal bool Is_dependent
		{
			get { return _isDependent; }
		}
		internal bool Is_relationship
		{
			get { return _isRelationship; }
		}
		/// <summary>
		/// MORPHAE rows whose SOURCE_ID is another type name a polymorphic type that lists this one
		/// as a member, and their SOURCE_IDs land in _morphaeSourceIds. Any such row makes this
		/// true.
		/// </summary>
		internal bool Is_used_in_polymorphic
		{
			get
			{
				return _morphaeSourceIds.Count() > 0;
			}
		}
		internal bool Is_versionable
		{
			get { return _isVersionable; }
		}
		/// <summary>
		/// use_src_access is honored only for relationships; for any other type this is false
		/// whatever the column holds.
		/// </summary>
		internal bool IsRelationshipAndUseSrcAccess
		{
			get { return _isRelationship ? _useSrcAccess : false; }
		}
		internal string Label
		{
			get { return _label; }
		}
		internal ClassableStrings LCMapIDs
		{
			get { return _lcMapIDs; }
		}
		internal bool LockNewInstanceOnVersion
		{
			get { return _myVersioningDiscipline.LockNewInstanceOnVersion; }
		}
		internal string[] Morphae_source_ids
		{
			get { return _morphaeSourceIds; }
		}
		internal string[] Morphae_related_ids
		{
			get { return _morphaeRelatedIds; }
		}
		internal string Name
		{
			get { return _name; }
		}
		internal string Open_icon
		{
			get { return _openIcon; }
		}
		/// <summary>
		/// Lists this type's id followed by the polymorphic types that contain it. For example, id
		/// A with source ids [P1, P2] gives [A, P1, P2]. A new list is built on every read.
		/// </summary>
		internal IList<string> PossibleIDsInPropertyDataSource
		{
			get
			{
				var ids = new List<string>(1);
				ids.Add(_id);
				if (_morphaeSourceIds.Length > 0)
				{
					ids.AddRange(_morphaeSourceIds);
				}
				return ids;
			}
		}

		internal string Revisions
		{
			get { return _revisions; }
		}
		internal string TeamId
		{
			get { return _teamId; }
			set { _teamId = value; }
		}
		internal bool Unlock_on_logout
		{
			get { return _unlockOnLogout; }
		}
		internal bool UnlockOldInstanceOnVersion
		{
			get { return _myVersioningDiscipline.UnlockOldInstanceOnVersion; }
		}
	    internal VersioningDisciplineType VersioningDiscipline
	    {
            get { return _versioningDiscipline; }
	    }
		internal bool VersionItemOnPropertyFloat
		{
			get { return _versionItemOnPropertyFloat; }
		}
        /// <summary>
        /// The base class returns false; subclasses may override this virtual property.
        /// </summary>
        internal virtual bool HideItemTypeInstancesInWhereUsedAndStructure
        {
            get { return false; }
        }
		/// <summary>
		/// StringToImplementationType maps federated to Table, so federated item types also report
		/// true here.
		/// </summary>
		internal virtual bool HasTable
		{
			get { return _implementationType == ImplementationType.Table; }
		}

		/// <summary>
		/// Reads the current row of itemTypeDataSet without advancing it. It then walks
		/// lifecycleAndCanAddDataSet and morphaeDataSet to their ends, so both of those readers are
		/// used up by this call.
		/// </summary>
		internal ItemTypeInfo(IInnovatorDataSet itemTypeDataSet,
			IInnovatorDataSet lifecycleAndCanAddDataSet, IInnovatorDataSet morphaeDataSet)
		{
			// id and name are read without a second indexer argument, unlike the other columns.
			_id = Conversions.ToString(itemTypeDataSet["id"]);
			_itemsAffectedByFloating = ItemsAffectedByFloating.AllItems;

			_name = Conversions.ToString(itemTypeDataSet["name"]);
			_allowPrivatePermission = Conversions.ToBoolean(itemTypeDataSet["allow_private_permission", false]);
			_class_structure = Conversions.ToString(itemTypeDataSet["class_structure", null]);
			_closeIcon = Conversions.ToString(itemTypeDataSet["close_icon", null]);
			_core = Conversions.ToBoolean(itemTypeDataSet["core", false]);
			_defaultPageSize = Conversions.ToInteger(itemTypeDataSet["default_page_size", -1]);
			_hideWhereUsed = Conversions.ToBoolean(itemTypeDataSet["hide_where_used", false]);
			// implementation_type is converted strictly. A null or unrecognised value makes
			// StringToImplementationType throw, and construction fails.
			_implementationType = StringToImplementationType(Conversions.ToString(itemTypeDataSet["implementation_type", null]));
			_instanceData = Conversions.ToString(itemTypeDataSet["instance_data", null]);
			_isDependent = Conversions.ToBoolean(itemTypeDataSet["is_dependent", false]);
			_isRelationship = Conversions.ToBoolean(itemTypeDataSet["is_relationship", false]);
			_isVersionable = Conversions.ToBoolean(itemTypeDataSet["is_versionable", false]);
			_keyedName = Conversions.ToString(itemTypeDataSet["keyed_name", null]);
			_label = Conversions.ToString(itemTypeDataSet["label", null]);
			_labelPlural = Conversions.ToString(itemTypeDataSet["label_plural", null]);
			_largeIcon = Conversions.ToString(itemTypeDataSet["large_icon", null]);
			// The SQL replaces a null MANUAL_VERSIONING with '0', so a missing value becomes
			// Automatic here rather than None. '1' gives Manual, the baseline constant gives
			// Baseline, and any other text throws.
			_versioningDiscipline = StringToVersioningDisciplineType(Conversions.ToString(itemTypeDataSet["manual_versioning", null]));
			_openIcon = Conversions.ToString(itemTypeDataSet["open_icon", null]);
			_permissionId = Conversions.ToString(itemTypeDataSet["permission_id", null]);
			_revisions = Conversions.ToString(itemTypeDataSet["revisions", null]);
            _historyTemplateId = Conversions.ToString(itemTypeDataSet["history_template", ""]);
			_structureView = Conversions.ToString(itemTypeDataSet["structure_view", null]);
			_unlockOnLogout = Conversions.ToBoolean(itemTypeDataSet["unlock_on_logout", false]);
			_useSrcAccess = Conversions.ToBoolean(itemTypeDataSet["use_src_access", false]);
			_enforceDiscovery = Conversions.ToBoolean(itemTypeDataSet["enforce_discovery", false]);
			_teamId = Conversions.ToString(itemTypeDataSet["team_id", null]);

			// Versionable relationships float only items in the current configuration; every other
			// type keeps AllItems.
			if (_isVersionable && _isRelationship)
			{
				_itemsAffectedByFloating = ItemsAffectedByFloating.ItemsInCurrentConfiguration;
			}

			// Baseline versioning turns on versioning an item when a property floats; the other
			// disciplines leave the flag false.
			if (_versioningDiscipline == VersioningDisciplineType.Baseline)
			{
				_versionItemOnPropertyFloat = true;
			}

			// The class structure has to exist before the two ClassableStrings, because they are
			// built on it to key their entries by class path.
			_classStructure = new ClassStructure(_class_structure, _id);

			_canAddIdentityIDs = new ClassableStrings(_classStructure);
			_lcMapIDs = new ClassableStrings(_classStructure);

			// Holds whichever list the current row's i value selected. The SQL only emits i of 0
			// or 1.
			ClassableStrings classStrings = null;

			// Rows arrive ordered by i and then SORT_ORDER. All can-add rows therefore come before
			// lifecycle rows, and within each list the entries keep their sort order.
			while (!(lifecycleAndCanAddDataSet.Eof))
			{
				var i = Conversions.ToInteger(lifecycleAndCanAddDataSet["i"]);

				switch (i)
				{ // "can add" AND lifecycle maps
					case 0:
						classStrings = _canAddIdentityIDs; break;
					case 1: classStrings = _lcMapIDs; break;
				}
				// class_path and related_id are passed "" as the indexer's second argument.
				// RELATED_ID is already filtered to non-null in the SQL.
				classStrings.Add(Conversions.ToString(lifecycleAndCanAddDataSet["class_path", ""]), Conversions.ToString(lifecycleAndCanAddDataSet["related_id", ""]));
				lifecycleAndCanAddDataSet.MoveNext();
			}

			// Skipped entirely when there are no MORPHAE rows, which leaves both arrays at their
			// empty defaults.
			if (!(morphaeDataSet.Eof))
			{
				// Row count is used only as capacity. Each accepted row goes into exactly one of
				// the two lists.
				List<string> sourceItemTypeIds = new List<string>(morphaeDataSet.RowsNumber);
				List<string> relatedItemTypeIds = new List<string>(morphaeDataSet.RowsNumber);

				while (!(morphaeDataSet.Eof))
				{
					string source_id = Conversions.ToString(morphaeDataSet["SOURCE_ID", ""]);
					string related_id = Conversions.ToString(morphaeDataSet["RELATED_ID", ""]);
					// Rows missing either side are skipped and add to neither list.
					if (string.IsNullOrEmpty(source_id) || string.IsNullOrEmpty(related_id))
					{
						morphaeDataSet.MoveNext();
						continue;
					}
					// The query returns rows where this id is either SOURCE_ID or RELATED_ID. When
					// SOURCE_ID is this type (compared ignoring case), RELATED_ID is a member
					// type. Otherwise this type is the RELATED_ID and SOURCE_ID names a
					// polymorphic parent.
					if (string.Equals(source_id, _id, StringComparison.OrdinalIgnoreCase))
					{
						// 4 case: source_id == related_id == id (strange case but possible)
						relatedItemTypeIds.Add(related_id);
					}
					else
					{
						sourceItemTypeIds.Add(source_id);
					}
					morphaeDataSet.MoveNext();
				}
				// Both arrays keep the dataset's row order, which follows IMPLEMENTATION_ORDER
				// when CreateHelper_GetMorphaeDS could sort by it.
				_morphaeRelatedIds = relatedItemTypeIds.ToArray();
				_morphaeSourceIds = sourceItemTypeIds.ToArray();
			}
			// VersioningDiscipline.Create receives this instance with every field above already
			// set.
			_myVersioningDiscipline = Aras.Server.Core.VersioningDiscipline.Create(this);
		}

    /// <summary>
    /// Always writes the attribute, as "1" for true and "0" for false.
    /// </summary>
    private static void AddAttribute(XmlElement itemType, string name, bool field)
    {
      if (field == false)
      {
        itemType.SetAttribute(name, ItemTypeInfo.StrFalse);
      }
      else
      {
        itemType.SetAttribute(name, ItemTypeInfo.StrTrue);
      }
    }

    /// <summary>
    /// A null value omits the attribute altogether, while an empty string is still written as an
    /// empty attribute.
    /// </summary>
    private static void AddAttribute(XmlElement itemType, string name, string field)
    {
      if (field != null)
      {
        itemType.SetAttribute(name, field);
      }
    }

		/// <summary>
		/// Can add smth in DataBase here. Exception will be thrown if you use callContext.ItemsCache.Purge
		/// </summary>
		/// <param name="item"></param>
		/// <param name="callContext"></param>
		/// <param name="itemTypeTableName"></param>
		internal virtual void AfterAdd(XmlElement item, CallContext callContext, ref string itemTypeTableName)
		{ }

		/// <summary>
		/// The base implementation only removes every node from errorDom.
		/// </summary>
		internal virtual void BeforeAdd(XmlElement item, XmlDocument errorDom, CallContext callContext)
		{
			errorDom.RemoveAll();
		}

		internal virtual void BeforeUpdate(UpdateItemInstructions instructions, XmlElement item,
			UpdatedItemInfoFromDb itemInfoFromDb, CallContext callContext)
		{ }

		// helper method for concrete ItemType's AfterUpdate
		internal virtual void AfterUpdate(IEnumerable<string> idsToUpdate, IInnovatorDatabase innovatorDatabase, IErrorLookup errorLookup, Cache cache)
		{ }

		/// <summary>
		/// Each On* wrapper runs the named server event through ExecuteOnXxxServerEvent. Only OnGet
		/// passes caller-supplied event-specific data; the others pass None and null.
		/// </summary>
		internal virtual bool OnDelete(IServerEvents serverEvents, XmlDocument inDom, XmlDocument outDom)
		{
			return ExecuteOnXxxServerEvent(serverEvents, inDom, outDom, "onDelete", EventSpecificData.None, null);
		}
		internal virtual bool OnAdd(IServerEvents serverEvents, XmlDocument inDom, XmlDocument outDom)
		{
			return ExecuteOnXxxServerEvent(serverEvents, inDom, outDom, "onAdd", EventSpecificData.None, null);
		}
		internal virtual bool OnUpdate(IServerEvents serverEvents, XmlDocument inDom, XmlDocument outDom)
		{
			return ExecuteOnXxxServerEvent(serverEvents, inDom, outDom, "onUpdate", EventSpecificData.None, null);
		}
		internal virtual bool OnGet(IServerEvents serverEvents, XmlDocument inDom, XmlDocument outDom,
			EventSpecificData eventSpecificData, object eventData)
		{
			return ExecuteOnXxxServerEvent(serverEvents, inDom, outDom, "onGet", eventSpecificData, eventData);
		}
		/// <summary>
		/// Wraps eventData in a one-entry dictionary keyed by inDom. It then calls
		/// serverEvents.Execute with this instance, the event name, true and
		/// ServerEventVersion.All, and returns that call's result.
		/// </summary>
		private bool ExecuteOnXxxServerEvent(IServerEvents serverEvents, XmlDocument inDom, XmlDocument outDom, string eventName, EventSpecificData eventSpecificData,
			object eventData)
		{
			Dictionary<XmlDocument, object> eventsData = new Dictionary<XmlDocument, object>();
			eventsData.Add(inDom, eventData);
			return serverEvents.Execute(outDom, this, eventName, eventSpecificData, eventsData, true, MetaDataInfo.ServerEventVersion.All);
		}
		/// <summary>
		///  Make sql for getting additional (beyond innovator columns: id, is_released, is_current, not_lockable, modified_on, related_id) info for update
		/// </summary>
		/// <param name="cco"></param>
		/// <param name="arr"></param>
		/// <returns></returns>
		private string BuildSelectBeforeUpdateSql(CallContext cco, string[] arr)
    {
      // The select list starts with the overridable
      // GetColumnsToSelectFromInstanceTableBeforeUpdate columns for alias i, then lcm.id as
      // lcm_id. Placeholders {0}-{5} are then filled with versioning columns, lifecycle state
      // columns, relationship columns, the instance table, versioning joins and lifecycle joins.
      InnovatorDatabase pConn = cco.DB.InnDatabase;

			string strSqlUpdatableItemInfo =
@"
SELECT " + this.GetColumnsToSelectFromInstanceTableBeforeUpdate(pConn, "i") + @", 
       lcm.id lcm_id 
       {0} 
       {1} 
       {2} 
FROM   {3} i 
 {4} 
 {5} 
";

			// A non-empty list gets a leading comma so it follows lcm_id in the select list; an
			// empty one leaves {0} blank.
			string extraColumnsForUpdatableItemInfo = _myVersioningDiscipline.GetColumnsForUpdatableItemInfo();
			if (!string.IsNullOrEmpty(extraColumnsForUpdatableItemInfo))
			{
				extraColumnsForUpdatableItemInfo = ", " + extraColumnsForUpdatableItemInfo;
			}

			// arr is null on the plain path. GetSelectBeforeUpdateSql passes the instance table
			// names of the possible source types when a relationship type has no fixed source.
			string joins = _myVersioningDiscipline.GetJoinsForUpdatableItemInfo(this, cco, arr);

			// LEFT JOINs keep items that have no current state. Their lcs and lcm columns,
			// including lcm_id, come back null.
			string lcJoin = " LEFT JOIN "
											+ pConn.GetTableName("Life_Cycle_State") + " lcs ON i.current_state = lcs.id " +
											" LEFT JOIN "
											+ pConn.GetTableName("Life_Cycle_Map") + " lcm ON lcm.id = lcs.source_id \r\n";

			string strColRel = null;
			// Relationship rows also select behavior and related_id, and
			// CreateUpdatedItemInfoFromDb builds UpdatableRelationshipInfo from such rows. For
			// other types {2} is empty.
			if (Is_relationship)
			{
				strColRel = ", i.behavior behavior, i.related_id related_id";
			}
			else
				strColRel = "";

			// For a non-relationship with no extra versioning columns, the result reads: SELECT
			// <columns>, lcm.id lcm_id, then the set_is_released and start_state columns, FROM
			// <instance table> i, then the versioning joins and the two lifecycle joins.
			string strSql = string.Format(CultureInfo.InvariantCulture, strSqlUpdatableItemInfo,
				extraColumnsForUpdatableItemInfo, ", lcs.set_is_released set_is_released, lcm.start_state start_state", strColRel,
				pConn.GetTableName(this.Instance_data),
				joins, lcJoin);
			return strSql;
		}

		#region Class Factory methods

		/// <summary>
		/// Returns null when no ItemType row has this id. The three datasets are disposed on
		/// return, so constructors copy their values into fields. An exact, case-sensitive
		/// instance_data match picks a subclass, and any other value yields a plain ItemTypeInfo.
		/// </summary>
		internal static ItemTypeInfo Create(string id, IInnovatorDatabase connection)
		{
			using (InnovatorDataSet itemTypeDs = CreateHelper_GetItemTypeDS(id, connection))
			{
				if (itemTypeDs.Eof)
				{
					return null;
				}

				// The follow-up queries run only after a row is confirmed, and they take the id
				// from that row rather than from the argument.
				using (var lifecycleAndCanaddDs = CreateHelper_GetLifecycleAndCanAddDS(itemTypeDs, connection))
				{
					using (var morphaeDs = CreateHelper_GetMorphaeDS(itemTypeDs, connection))
					{
						// This code selects ItemTypeInfo or one of descendant classes depending uppon type of ItemType.
						string instData = Conversions.ToString(itemTypeDs["instance_data"]);

						// Ordinal comparison means a differently cased value such as "Access"
						// falls through to the base class.
						if (string.Equals("ACCESS", instData, StringComparison.Ordinal))
						{
							return new ItemTypeAccessInfo(itemTypeDs, lifecycleAndCanaddDs, morphaeDs);
						}
						if (string.Equals("ALLOWED_PERMISSION", instData, StringComparison.Ordinal))
						{
							return new ItemTypeAllowedPermissionInfo(itemTypeDs, lifecycleAndCanaddDs, morphaeDs);
						}
						if (string.Equals("ITEMTYPE", instData, StringComparison.Ordinal))
						{
							return new ItemTypeItemTypeInfo(itemTypeDs, lifecycleAndCanaddDs, morphaeDs);
						}
						if (string.Equals("ITEMTYPE_LIFE_CYCLE", instData, StringComparison.Ordinal))
						{
							return new ItemTypeItemTypeLifeCycleInfo(itemTypeDs, lifecycleAndCanaddDs, morphaeDs);
						}
						if (string.Equals("PROPERTY", instData, StringComparison.Ordinal))
						{
							return new ItemTypePropertyInfo(itemTypeDs, lifecycleAndCanaddDs, morphaeDs);
						}
						if (string.Equals("RELATIONSHIPTYPE", instData, StringComparison.Ordinal))
						{
							return new ItemTypeRelationshipTypeInfo(itemTypeDs, lifecycleAndCanaddDs, morphaeDs);
						}
						if (string.Equals("FILECONTAINERLOCATOR", instData, StringComparison.Ordinal))
						{
							return new ItemTypeFileContainerLocatorInfo(itemTypeDs, lifecycleAndCanaddDs, morphaeDs);
						}
						if (string.Equals("SECUREMESSAGE", instData, StringComparison.Ordinal))
						{
							return new ItemTypeSecureMessageInfo(itemTypeDs, lifecycleAndCanaddDs, morphaeDs);
						}
						return new ItemTypeInfo(itemTypeDs, lifecycleAndCanaddDs, morphaeDs);
					}
				}
			}
		}

		private static InnovatorDataSet CreateHelper_GetItemTypeDS(string id, IInnovatorDatabase connection)
		{
			string sqlToGetItemType = string.Format(CultureInfo.InvariantCulture, @"SELECT it.ID                                 id, 
       it.NAME                               name, 
       {4}({0}, {1}) label, 
       {4}({2}, {3}) label_plural, 
       it.OPEN_ICON                          open_icon, 
       it.CLOSE_ICON                         close_icon, 
       it.LARGE_ICON                         large_icon, 
       it.REVISIONS                          revisions, 
       it.INSTANCE_DATA                      instance_data, 
       it.PERMISSION_ID                      permission_id, 
       it.CLASS_STRUCTURE                    class_structure, 
       it.STRUCTURE_VIEW                     structure_view, 
       it.KEYED_NAME                         keyed_name, 
       {4}(it.IS_VERSIONABLE, '0')           is_versionable, 
       {4}(it.IS_DEPENDENT, '0')             is_dependent, 
       {4}(it.CORE, '0')                     core, 
       {4}(it.IS_RELATIONSHIP, '0')          is_relationship, 
       {4}(it.HIDE_WHERE_USED, '0')          hide_where_used, 
       {4}(it.MANUAL_VERSIONING, '0')        manual_versioning, 
       {4}(it.UNLOCK_ON_LOGOUT, '0')         unlock_on_logout, 
       {4}(it.USE_SRC_ACCESS, '0')           use_src_access, 
       {4}(it.DEFAULT_PAGE_SIZE, 0)          default_page_size, 
       {4}(it.ALLOW_PRIVATE_PERMISSION, '0') allow_private_permission, 
       it.IMPLEMENTATION_TYPE                implementation_type, 
       {4}(it.ENFORCE_DISCOVERY, '0')        enforce_discovery, 
       it.HISTORY_TEMPLATE                   history_template, 
       it.TEAM_ID                            team_id
FROM   {5} it 
WHERE  it.ID = @id", 
				I18NHelper.GetRealColumnNm("it.LABEL"), I18NHelper.GetDefaultColumnNm("it.LABEL"),
				I18NHelper.GetRealColumnNm("it.LABEL_PLURAL"), I18NHelper.GetDefaultColumnNm("it.LABEL_PLURAL"),
				connection.sqlNull(), connection.GetTableName("ItemType"));

			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();

			parameters.Add("@id", InnovatorDataType.item_, id);
			return connection.ExecuteSelectCommand(sqlToGetItemType, parameters);
		}

		/// <summary>
		/// Builds one UNION ALL query: CAN_ADD rows are tagged i=0 and ITEMTYPE_LIFE_CYCLE rows
		/// i=1. Both are filtered to this SOURCE_ID and a non-null RELATED_ID, and ordered by i
		/// then SORT_ORDER, which is the grouping the constructor's loop relies on.
		/// </summary>
		private static InnovatorDataSet CreateHelper_GetLifecycleAndCanAddDS(IInnovatorDataSet itemTypeDs, IInnovatorDatabase connection)
		{
			string id = Conversions.ToString(itemTypeDs["id"]);
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
			string sqlToGetLifeCycleCanAdd = "";

			string[] tables =
					{
						connection.GetTableName("CAN_ADD"), connection.GetTableName("ITEMTYPE_LIFE_CYCLE")
					};

			// Two iterations give: SELECT 0 AS [i] ... FROM <can add table> WHERE ... plus the
			// CAN_ADD condition, then UNION ALL, then SELECT 1 AS [i] ... FROM <lifecycle table>
			// WHERE ... with no extra condition.
			for (int i = 0; i <= tables.Length - 1; i++)
			{
				string addconditional = "";
				if (i == 0)
				{
					// Only the CAN_ADD branch gets this filter. It passes the column and @can_add0
					// to sqlNull() and keeps rows whose result equals @can_add1.
					addconditional = " AND " + connection.sqlNull() + "([CAN_ADD], @can_add0) = @can_add1 ";
				}
				if (i > 0)
				{
					sqlToGetLifeCycleCanAdd += "\r\n UNION ALL ";
				}
				sqlToGetLifeCycleCanAdd += string.Format(CultureInfo.InvariantCulture, @"
SELECT {0} AS [i], 
       [CLASS_PATH], 
       [RELATED_ID], 
       [SORT_ORDER] 
FROM   {1} 
WHERE  [SOURCE_ID] = @id 
       AND [RELATED_ID] IS NOT NULL{2} ", i.ToString(CultureInfo.InvariantCulture), tables[i], addconditional);
			}

			sqlToGetLifeCycleCanAdd += @"
ORDER BY [i], [SORT_ORDER]";
			parameters.Add("@id", InnovatorDataType.item_, id);
			// Both flag values are bound as boolean-typed parameters rather than placed in the SQL
			// text.
			parameters.Add("@can_add0", InnovatorDataType.boolean_, "0");
			parameters.Add("@can_add1", InnovatorDataType.boolean_, "1");

			return connection.ExecuteSelectCommand(sqlToGetLifeCycleCanAdd, parameters);
		}

		/// <summary>
		/// Returns rows where this type is on either side of MORPHAE. The IMPLEMENTATION_ORDER sort
		/// is added only when that column exists; otherwise no ORDER BY is sent.
		/// </summary>
		private static InnovatorDataSet CreateHelper_GetMorphaeDS(InnovatorDataSet itemTypeDs, IInnovatorDatabase connection)
		{
			string sql = "SELECT [SOURCE_ID], [RELATED_ID] FROM "
				+ connection.GetTableName("MORPHAE")
				+ " WHERE [SOURCE_ID] = @id OR [RELATED_ID] = @id ";
			if (connection.TableColumnExists("MORPHAE", "IMPLEMENTATION_ORDER"))
			{
				sql += " ORDER BY IMPLEMENTATION_ORDER";
			}

			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@id", InnovatorDataType.item_, Conversions.ToString(itemTypeDs["id"]));

			return connection.ExecuteSelectCommand(sql, parameters);
		}
		#endregion

		/// <summary>
		/// Relationships get UpdatableRelationshipInfo, matching the behavior and related_id
		/// columns that BuildSelectBeforeUpdateSql adds for them.
		/// </summary>
		internal virtual UpdatedItemInfoFromDb CreateUpdatedItemInfoFromDb(InnovatorDataSet dataSet)
		{
			if (Is_relationship)
			{
				return new UpdatableRelationshipInfo(dataSet);
			}
			else
			{
				return new UpdatedItemInfoFromDb(dataSet);
			}
		}

		/// <summary>
		/// DoVersionOnUpdate and IsAllowedForVersion forward to the object returned by
		/// VersioningDiscipline.Create and add no logic of their own.
		/// </summary>
		internal bool DoVersionOnUpdate(UpdatedItemInfoFromDb updatableItemInfo, XmlElement item, XML xmlUtils)
		{
			return _myVersioningDiscipline.DoVersionOnUpdate(updatableItemInfo, item, xmlUtils);
		}
		internal bool IsAllowedForVersion(UpdatedItemInfoFromDb itemInfo, XmlElement item)
		{
			return _myVersioningDiscipline.IsAllowedForVersion(itemInfo, item);
		}
		/// <summary>
		/// Each column is aliased to its own name under the given table alias, so alias i gives
		/// "i.id id, i.permission_id permission_id, ..." through managed_by_id. Being virtual,
		/// subclasses can change the list.
		/// </summary>
		internal virtual string GetColumnsToSelectFromInstanceTableBeforeUpdate(IInnovatorDatabase conn, string instanceTableAlias)
		{
			string strColumnsOnlyForInstanceTable = string.Format(
CultureInfo.InvariantCulture, @"{0}.id id,
{0}.permission_id permission_id,
{0}.classification classification,
{0}.locked_by_id locked_by_id,
{0}.team_id team_id,
{0}.current_state current_state,
{0}.owned_by_id owned_by_id,
{0}.managed_by_id managed_by_id", instanceTableAlias);

			return strColumnsOnlyForInstanceTable;
		}
		/// <summary>
		/// Get main LcMap by current classification for the ItemType
		/// </summary>
		/// <param name="cache"></param>
		/// <param name="classification"></param>
		/// <returns>First LcMap in the
		/// lc_map collection.
		/// Null - if cannot find the map
		/// </returns>
		internal LCMapInfo GetDefaultLcMap(ICache cache, string classification)
		{
			// Takes the first lifecycle map id stored for the classification, which is the lowest
			// SORT_ORDER. With none it returns null without touching the cache.
			return LCMapIDs.Items(classification).Length > 0 ? cache.GetLcMapFromCache(LCMapIDs.Items(classification)[0]) : null;
		}
        /// <summary>
        /// Returns this id, then the morphae source ids, then the related ids, in an array of exact
        /// capacity. Duplicates stay: a row whose source and related ids are both this id adds it
        /// again among the related ids.
        /// </summary>
        public string[] GetGuidsItemDependsOn()
        {
            var result = new List<string>(1 + Morphae_source_ids.Length + Morphae_related_ids.Length);
            result.Add(_id);
            result.AddRange(Morphae_source_ids);
            result.AddRange(Morphae_related_ids);
            return result.ToArray();
        }

		/// <summary>
		/// Builds an Item element with myDoc but does not append it there; it is returned to the
		/// caller. Null string fields leave their attributes out, while booleans are always
		/// written.
		/// </summary>
		internal XmlElement GetInstanceContentAsXmlElement(CallContext cco, XmlDocument myDoc)
		{
			var itemType = myDoc.CreateElement("Item");

			string implType = null;

			// implType stays null for any other implementation type, so the implementation_type
			// attribute is then omitted.
			if (_implementationType == ImplementationType.Table)
			{
				implType = Enum.EnumItemTypeSourceType.table_str;
			}
			else if (_implementationType == ImplementationType.Polymorphic)
			{
				implType = Enum.EnumItemTypeSourceType.polymorphic_str;
			}

			AddAttribute(itemType, Enum.EnumItemType.implementation_type, implType);
			AddAttribute(itemType, Enum.EnumItemType.id, _id);
			AddAttribute(itemType, Enum.EnumItemType.name, _name);
			AddAttribute(itemType, Enum.EnumItemType.icon_label, _label);
			AddAttribute(itemType, Enum.EnumItemType.label_plural, _labelPlural);
			AddAttribute(itemType, Enum.EnumItemType.open_icon, _openIcon);
			AddAttribute(itemType, Enum.EnumItemType.close_icon, _closeIcon);
			AddAttribute(itemType, Enum.EnumItemType.large_icon, _largeIcon);
			AddAttribute(itemType, Enum.EnumItemType.revisions, _revisions);
			AddAttribute(itemType, Enum.EnumItemType.instance_data, _instanceData);
			AddAttribute(itemType, Enum.EnumItemType.permission_id, _permissionId);
			AddAttribute(itemType, Enum.EnumItemType.class_structure, _class_structure);
			AddAttribute(itemType, Enum.EnumItemType.structure_view, _structureView);
			AddAttribute(itemType, Enum.EnumItemType.keyed_name, _keyedName);
			// Reading order_by fills the cached _orderBy from the cache's property list if it has
			// not yet been computed.
			AddAttribute(itemType, Enum.EnumItemType.order_by, string.Join(",", GetListOfColumnsToOrderBy(cco.Cache)));
			AddAttribute(itemType, Enum.EnumItemType.default_permission_id, _defaultPermissionId);
			AddAttribute(itemType, Enum.EnumItemType.history_template, _historyTemplateId);
			AddAttribute(itemType, Enum.EnumItemType.is_versionable, _isVersionable);
			AddAttribute(itemType, Enum.EnumItemType.is_dependent, _isDependent);
			AddAttribute(itemType, Enum.EnumItemType.core, _core);
			AddAttribute(itemType, Enum.EnumItemType.is_relationship, _isRelationship);
			AddAttribute(itemType, Enum.EnumItemType.hide_where_used, _hideWhereUsed);
			// Uses the enum's ToString, giving member names such as Manual or Baseline rather than
			// the codes that StringToVersioningDisciplineType parses.
			AddAttribute(itemType, Enum.EnumItemType.manual_versioning, (_versioningDiscipline).ToString());
			AddAttribute(itemType, Enum.EnumItemType.unlock_on_logout, _unlockOnLogout);
			AddAttribute(itemType, Enum.EnumItemType.use_src_access, _useSrcAccess);
			AddAttribute(itemType, Enum.EnumItemType.default_page_size, Conversions.ToString(_defaultPageSize));
			AddAttribute(itemType, Enum.EnumItemType.allow_private_permission, _allowPrivatePermission);
			AddAttribute(itemType, Enum.EnumItemType.team_id, _teamId);

			return itemType;
		}
		/// <summary>
		/// Lifecycle maps come from the cache keyed by this type's id.
		/// </summary>
		internal Aras.Server.Core.LCMapsList GetLifeCycles(Cache cache)
		{
			return cache.GetLcMapsFromCache(_id);
		}
		/// <summary>
		/// Both GetNewVersionValueForNewItem overloads forward to the versioning discipline object.
		/// </summary>
		internal string GetNewVersionValueForNewItem(CopyItemOptions copyItemOptions)
		{
			return _myVersioningDiscipline.GetNewVersionValueForNewItem(copyItemOptions);
		}
		/// <summary>
		/// Get value of is_current property to create a new item
		/// </summary>
		/// <param name="item"></param>
		/// <param name="xmlUtils"></param>
		/// <returns></returns>
		internal char GetNewVersionValueForNewItem(XmlElement item, XML xmlUtils)
		{
			return _myVersioningDiscipline.GetNewVersionValueForNewItem(item, xmlUtils);
		}

		/// <summary>
		/// Computed once, then cached in _orderBy. Properties with a non-empty order_by group by
		/// its integer value in ascending order, then keyed columns are appended. For example,
		/// item_number (order 1, keyed), name (order 2) and a keyed description with no order give
		/// [item_number, name, description].
		/// </summary>
		internal IList<string> GetListOfColumnsToOrderBy(ICache cache)
		{
			if (_orderBy == null)
			{
				SortedList<int, List<string>> orderByFromXml = new SortedList<int, List<string>>();
				List<string> orderBy2nd = new List<string>();
				PropertiesList all = GetProperties(cache);
				// Properties sharing the same order_by value keep the order they have in the
				// cached property list.
				for (int i = 0; i <= all.Count - 1; i++)
				{
					PropertyInfo property = all[i];
					if (!(string.IsNullOrEmpty(property.OrderBy)) &&
							property.Data_type != InnovatorDataType.text_ &&
							property.Data_type != InnovatorDataType.formatted_text_)
					{
						List<string> columns = null;
						// order_by is converted to an integer to key the SortedList, which yields
						// groups in ascending key order.
						var order = Conversions.ToInteger(property.OrderBy);
						if (!orderByFromXml.TryGetValue(order, out columns))
						{
							columns = new List<string>();
							orderByFromXml.Add(order, columns);
						}
						columns.Add(property.Name);
					}
					else
					{
						// A keyed property lands here whenever it has no order_by or is text or
						// formatted_text, so a keyed text property with order_by still becomes a
						// secondary column. md5 keyed properties never do.
						if (property.Is_keyed && property.Data_type != InnovatorDataType.md5_)
						{
							orderBy2nd.Add(property.Name);
						}
					}
				}

				List<string> orderBy = new List<string>();
				foreach (var p in orderByFromXml)
				{
					orderBy.AddRange(p.Value);
				}

				// sort_order is added only for relationships that have no order_by column at all,
				// and it comes before any keyed columns.
				if (Is_relationship && orderBy.Count == 0)
				{
					orderBy.Add("sort_order");
				}

				foreach (string columnName in orderBy2nd)
				{
					// IndexOf compares names exactly, so a keyed column is skipped only if that
					// same name is already present.
					if (orderBy.IndexOf(columnName) == -1)
					{
						orderBy.Add(columnName);
					}
				}
				_orderBy = orderBy;
			}
			return _orderBy;
		}

		/// <summary>
		/// Qualifies each cached column with the table name. Table T with columns [a, b] gives
		/// "T.a,T.b", and no columns gives "".
		/// </summary>
		internal string GetOrderBy(IInnovatorDatabase innovatorDatabase, ICache cache)
		{
			IList<string> columns = GetListOfColumnsToOrderBy(cache);
			List<string> realColumns = new List<string>(columns.Count);
			string tablename = TableName(innovatorDatabase);
			realColumns.AddRange(columns.Select(s => tablename + "." + s));
			return string.Join(",", realColumns);
		}
		/// <summary>
		/// Always returns a clause starting with " ORDER BY ", and appends T.id unless id is
		/// already a sort column. With no client text it uses the cached default columns. Otherwise
		/// it parses the client list, keeping only columns this type has.
		/// </summary>
		internal string GetOrderByClause(IInnovatorDatabase innovatorDatabase, ICache cache, string orderByFromClient)
		{
			string tablename = TableName(innovatorDatabase);
			string sqlResultOrderBy = "";
			Boolean isIdOrderByColumn = false;
			if (string.IsNullOrEmpty(orderByFromClient))
			{
				IList<string> columns = GetListOfColumnsToOrderBy(cache);
				if (columns.Count > 0)
				{
					// On the default path, id counts as present only if the literal name "id" is
					// in the computed list.
					isIdOrderByColumn = !(columns.IndexOf("id") == -1);
					orderByFromClient = GetOrderBy(innovatorDatabase, cache);
					sqlResultOrderBy = orderByFromClient;
				}
			}
			else
			{
				List<string> columnNames = new List<string>();
				List<string> columnSorts = new List<string>();
				sqlResultOrderBy = "";
				// Each comma-separated entry is trimmed and split on single spaces. The first
				// piece is the column and the second, upper-cased, is the direction, so an entry
				// with two spaces before its direction gets an empty direction.
				foreach (string orderByClause in orderByFromClient.Split(Convert.ToChar(",", CultureInfo.InvariantCulture)))
				{
					var clauseTrimmed = orderByClause.Trim();
					var arrayString = clauseTrimmed.Split(Convert.ToChar(" "));
					var columnName = string.Empty;
					var sortDirectionFromClient = string.Empty;
					if (arrayString.Length > 0)
					{
						if (arrayString[0].LastIndexOf(".", StringComparison.Ordinal) > -1)
						{
							// For a prefixed name such as x.name, the segment after the first dot
							// is used as the column.
							columnName = arrayString[0].Split(Convert.ToChar("."))[1];
						}
						else
						{
							columnName = arrayString[0];
						}
						if (arrayString.Length > 1)
						{
							sortDirectionFromClient = arrayString[1].ToUpper(CultureInfo.InvariantCulture);
						}
					}
					// if property is null, then this sort clause bears no meaning, because this ItemType has no such column, and we skip it
					PropertyInfo pi = GetProperty(cache, columnName);
					// Unknown columns, federated and foreign properties are dropped without error.
					// The column keeps the client's spelling, not pi.Name.
					if (pi != null && pi.Data_type != InnovatorDataType.federated_ && pi.Data_type != InnovatorDataType.foreign_)
					{
						if (string.Equals(pi.Name, SystemPropertyName.id, StringComparison.OrdinalIgnoreCase))
						{
							isIdOrderByColumn = true;
						}
						columnNames.Add(tablename + "." + columnName);
						// Any direction other than ASC or DESC, after upper-casing, is replaced by
						// an empty string, so the database default applies.
						if (sortDirectionFromClient.Equals("DESC") || sortDirectionFromClient.Equals("ASC"))
						{
							columnSorts.Add(sortDirectionFromClient);
						}
						else
						{
							columnSorts.Add("");
						}
					}
				}
				// Example: "x.name desc, id" on table T gives " T.name DESC, T.id ", and id is
				// already present so T.id is not added again.
				for (int i = 0; i <= columnNames.Count - 1; i++)
				{
					if (sqlResultOrderBy.Length > 0)
					{
						sqlResultOrderBy = sqlResultOrderBy + ",";
					}
					sqlResultOrderBy = sqlResultOrderBy + " " + columnNames[i] + " " + columnSorts[i];
				}
				orderByFromClient = sqlResultOrderBy;
			}

			string orderByClauseMain = " ORDER BY ";
			// The default path also arrives here with its computed list. If every client entry was
			// dropped, orderByFromClient is now empty and the else branch applies.
			if (!string.IsNullOrEmpty(orderByFromClient))
			{
				// we have any clauses that came from the client, server side or any other
				// Transform all columns in the Order By clause to their localized columns
				sqlResultOrderBy = I18NHelper.TransformWhereOrOrderByClause(this, sqlResultOrderBy, true);
				// First the unconditionally added clauses from client, server side code etc.
				orderByClauseMain = orderByClauseMain + sqlResultOrderBy;
				if (!isIdOrderByColumn)
				{ // if there is no id in sort conditions, we add it to sort by id secondary sort
					orderByClauseMain = orderByClauseMain + ", " + tablename + ".id";
				}
			}
			else
			{
				// With no usable columns from either path, the result is " ORDER BY T.id", where T
				// is the table name.
				orderByClauseMain = orderByClauseMain + tablename + ".id";
			}
			return orderByClauseMain;
		}

		/// <summary>
		/// Properties are cached per item type id, so every property lookup below goes through the
		/// cache.
		/// </summary>
		internal PropertiesList GetProperties(ICache cache)
		{
			return cache.GetPropertiesListFromCache(Id);
		}
		/// <summary>
		/// Keeps item-typed properties whose data source equals the File special item type's entry,
		/// compared ordinally. The result is empty if there are none.
		/// </summary>
		internal IList<PropertyInfo> GetPropertiesOfTypeFile(CallContext callContext)
		{
			PropertiesList p = GetProperties(callContext.Cache);
			List<PropertyInfo> properties = new List<PropertyInfo>(p.Count);
			for(int i = 0; i <= p.Count - 1; i++)
			{
				PropertyInfo pInfo = p[i];
				if (pInfo.Data_type == InnovatorDataType.item_
					&& string.Equals(pInfo.Data_source, Files.CommonFileMethods.SpecialItemTypes["File"], StringComparison.Ordinal))
				{
					properties.Add(pInfo);
				}
			}
			return properties;
		}

		/// <summary>
		/// Linear search ignoring case. It returns the first match, or null when the type has no
		/// such property.
		/// </summary>
		internal PropertyInfo GetProperty(ICache cache, string propName)
		{
			PropertiesList p = GetProperties(cache);
			for (int i = 0; i <= p.Count - 1; i++)
			{
				PropertyInfo pInfo = p[i];
				if (string.Equals(propName, pInfo.Name, StringComparison.OrdinalIgnoreCase))
				{
					return pInfo;
				}
			}
			return null;
		}
		/// <summary>
		/// Joins with ", " the names of properties that CanBeSelectedFromDatabase allows, in list
		/// order. If none qualify it returns "".
		/// </summary>
		internal string GetPropertyNamesForSelectAll(Cache cache)
		{
			StringBuilder s = new StringBuilder(1024);
			PropertiesList ps = GetProperties(cache);
			for (int i = 0; i <= ps.Count - 1; i++)
			{
				PropertyInfo p = ps[i];
				if (p.CanBeSelectedFromDatabase())
				{
					if (s.Length > 0)
					{
						s.Append(", ");
					}
					s.Append(p.Name);
				}
			}
			return s.ToString();
		}
		/// <summary>
		/// Get sql for getting id, is_released, is_current, not_lockable, modified_on, related_id (some fields are additional) for item by emulating innovator query
		/// </summary>
		/// <param name="callContext"></param>
		/// <param name="criteria"></param>
		/// <returns></returns>
		private string GetSelectBeforeUpdateSql(CallContext callContext, ItemCriteria criteria)
		{
			// The plain query is built first. For a relationship type with an empty Source_id, it
			// is rebuilt, passing the instance table of each possible source item type to the
			// versioning joins.
			string sql = BuildSelectBeforeUpdateSql(callContext, null);
			if (Is_relationship)
			{
				RelationshipTypeInfo relInfo = callContext.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Id, this.Id);
				if (string.IsNullOrEmpty(relInfo.Source_id))
				{
					var sourceItemTypes = relInfo.SourceItemTypes(callContext.DB.InnDatabase);
					var instData = new string[sourceItemTypes.Count];
					for (int i = 0; i <= sourceItemTypes.Count - 1; i++)
					{
						var sourceItemType = callContext.Cache.GetItemTypeFromCache(CriteriaType.Id, sourceItemTypes[i]);
						instData[i] = sourceItemType.Instance_data;
					}
					sql = BuildSelectBeforeUpdateSql(callContext, instData);
				}
			}
			// Rows are restricted by an id subquery on GetTableName(this) with the criteria's SQL
			// clause, while the outer select reads the Instance_data table under alias i.
			return sql + @"
WHERE i.[ID] IN (SELECT [ID] FROM " + callContext.DB.InnDatabase.GetTableName(this) + @" WHERE "
			+ criteria.SqlClause + ")";
		}
		internal SqlFloatStatement GetSqlClauseToFloatViaSQL(CallContext callContext, string joins, InnovatorDBCommandParameterCollection pars, FloatMode floatMode)
		{
			// These three methods forward to the versioning discipline object and add nothing of
			// their own.
			return _myVersioningDiscipline.GetSqlClauseToFloatViaSQL(callContext, this, joins, pars, floatMode);
		}
		internal string GetSqlToSetNewVersionValueForUnlockedItem(InnovatorDBCommandParameterCollection pars)
		{
			return _myVersioningDiscipline.GetSqlToSetNewVersionValueForUnlockedItem(pars);
		}
		internal string GetSqlToSetVersionPropertiesOnPromote(LCSInfo lifeCycleState, SetItemStateInstructions instructions,
			IInnovatorDatabase connection, InnovatorDBCommandParameterCollection sqlParams)
		{
			return this._myVersioningDiscipline.GetSqlToSetVersionPropertiesOnPromote(lifeCycleState, instructions, connection, sqlParams);
		}
		/// <summary>
		/// Throws ItemNotFoundException when the criteria match nothing. Otherwise it returns one
		/// info object per row in query order and replaces idlist with a new array holding each
		/// row's id at the same index. Parameters are built from the criteria.
		/// </summary>
		internal UpdatedItemInfoFromDb[] GetUpdatedItemsInfo(CallContext callContext, ItemCriteria itemCriteria, ref string[] idlist)
		{
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection(itemCriteria);
			InnovatorDataSet multipleItemInfoFromDb = callContext.DB.InnDatabase.ExecuteSelectCommand(
				GetSelectBeforeUpdateSql(callContext, itemCriteria), parameters);

			if (multipleItemInfoFromDb.Eof)
			{
				throw ItemNotFoundException.Create(callContext.ErrorLookup, new FailedItemDetails(Name, itemCriteria));
			}
			int rowsNumber = multipleItemInfoFromDb.RowsNumber;
			// this is real row number of selecting query
			UpdatedItemInfoFromDb[] itemsInfo = new UpdatedItemInfoFromDb[rowsNumber];
			idlist = new string[rowsNumber];
			for (int i = 0; i <= rowsNumber - 1; i++)
			{
				UpdatedItemInfoFromDb itemInfo = CreateUpdatedItemInfoFromDb(multipleItemInfoFromDb);
				// doVersionAspect is read from the same row before the reader advances.
				itemInfo.doVersionAspect = _myVersioningDiscipline.GetDoVersionAspectInfo(multipleItemInfoFromDb);
				itemsInfo[i] = itemInfo;
				idlist[i] = itemInfo.id;
				multipleItemInfoFromDb.MoveNext();
			}

			return itemsInfo;
		}
		/// <summary>
		/// Relationships that use source access return false at once, without throwing even when
		/// doThrowExIfNoCanAdd is true. Otherwise each classification in the class structure is
		/// tried without throwing, the first grant wins, and the exception is raised only after all
		/// fail.
		/// </summary>
		internal bool HasCanAdd(IErrorLookup errorLookup, IGetItemProxy getItem, XmlElement item, bool doThrowExIfNoCanAdd)
		{
			if (IsRelationshipAndUseSrcAccess)
			{
				return false;
			}
			foreach (ClassStructureItem classStructureItem in ClassStructure.Items)
			{
				if (HasCanAdd(errorLookup, getItem, item, classStructureItem.ClassFullName, false))
				{
					return true;
				}
			}
			if (doThrowExIfNoCanAdd)
			{
				throw ServerExceptionFactory.Create(errorLookup, typeof(PermissionsNoCanAddFoundException), new FailedItemDetails(item), getItem);
			}
			return false;
		}
		/// <summary>
		/// The check runs against the current user's identities. Super_User always passes.
		/// Otherwise access is granted when the identity list matches any can-add identity stored
		/// for the classification.
		/// </summary>
		internal bool HasCanAdd(IErrorLookup errorLookup, IGetItemProxy getItem, XmlElement item, string classification, bool doThrowExIfNoCanAdd)
		{
			if (IsRelationshipAndUseSrcAccess)
			{
				return false;
			}
			var identities = Security.Permissions.Current.CurrentUserIdentitiesList;
			string[] canAddIdentitiesForItemType = _canAddIdentityIDs.Items(classification);

			if (Core.Permissions.IdentityListHasId(identities, SysIdentities.Super_User)
				|| Core.Permissions.IdentityListHasId(identities, canAddIdentitiesForItemType))
			{
				return true;
			}
			else
			{
				if (doThrowExIfNoCanAdd)
				{
					throw ServerExceptionFactory.Create(errorLookup, typeof(PermissionsNoCanAddFoundException), new FailedItemDetails(item), getItem);
				}
			}
			return false;
		}
		/// <summary>
		/// Empty virtual hook; subclasses may override it.
		/// </summary>
		internal virtual void PurgeSpecificDependencies(Delete.PurgeItemMode mode, CCProxy ccProxy, string parentId,
			Dictionary<string, List<string>> itemsToDeleteIDs, string id, ref string sourceId)
		{
		}
		#region Conversion
		/// <summary>
		/// Inverse of StringToImplementationType for Table and Polymorphic only. Any other enum
		/// value throws NotImplementedException.
		/// </summary>
		internal static string ImplementationTypeToString(ImplementationType value)
		{
			switch (value)
			{
				case ImplementationType.Table:
					return Enum.EnumItemTypeSourceType.table_str;
				case ImplementationType.Polymorphic:
					return Enum.EnumItemTypeSourceType.polymorphic_str;
				default:
					throw new System.NotImplementedException();
			}
		}
		/// <summary>
		/// Exact comparisons. The federated string maps to Table, so converting back yields the
		/// table string. null throws ArgumentNullException, and any other text throws
		/// ArgumentOutOfRangeException.
		/// </summary>
		internal static ImplementationType StringToImplementationType(string value)
		{
			if (value == null)
			{
				throw new ArgumentNullException("value");
			}
			if (value == Enum.EnumItemTypeSourceType.table_str)
			{
				return ImplementationType.Table;
			}
			else if (value == Enum.EnumItemTypeSourceType.federated_str)
			{
				return ImplementationType.Table;
			}
			else if (value == Enum.EnumItemTypeSourceType.polymorphic_str)
			{
				return ImplementationType.Polymorphic;
			}
			else
			{
				throw new ArgumentOutOfRangeException("value");
			}
		}

		/// <summary>
		/// Null or empty gives None, which has no case in VersioningDisciplineTypeToString and
		/// would throw there.
		/// </summary>
		internal static VersioningDisciplineType StringToVersioningDisciplineType(string value)
		{
			if (string.IsNullOrEmpty(value))
			{
				return VersioningDisciplineType.None;
			}
			if (value == ItemTypeInfo.StrFalse)
			{
				return VersioningDisciplineType.Automatic;
			}
			if (value == ItemTypeInfo.StrTrue)
			{
				return VersioningDisciplineType.Manual;
			}
			if (value == Enum.EnumItemTypeVersioningDiscipline.BaselineVersioningDiscipline)
			{
				return VersioningDisciplineType.Baseline;
			}
			throw new ArgumentOutOfRangeException("value");
		}
		internal static string VersioningDisciplineTypeToString(VersioningDisciplineType value)
		{
			switch (value)
			{
				case VersioningDisciplineType.Automatic:
					return ItemTypeInfo.StrFalse;
				case VersioningDisciplineType.Baseline:
					return Enum.EnumItemTypeVersioningDiscipline.BaselineVersioningDiscipline;
				case VersioningDisciplineType.Manual:
					return ItemTypeInfo.StrTrue;
				default:
					throw new System.NotImplementedException();
			}
		}
		#endregion

		/// <summary>
		/// Resolves the physical table from Instance_data through the connection, for example for
		/// the ORDER BY prefixes.
		/// </summary>
		internal string TableName(IInnovatorDatabase conn)
		{
			return conn.GetTableName(Instance_data);
		}
		/// <summary>
		/// Update part of the item that was created as the result of Versioning.
		/// Updating <code>generation, major_rev, minor_rev, revision(if it decalred), sort_order_asstring(property is merge)</code>
		/// fields of the new versioned item.
		/// </summary>
		/// <param name="item"></param>
		/// <param name="versionItemInstructions"></param>
		/// <param name="outDom"></param>
		/// <param name="itemCriteria"></param>
		/// <param name="oldIdsNewIds"></param>
		/// <param name="newIdsGroupedByState"></param>
		/// <param name="updateItemProxy"></param>
		internal void UpdateItemAfterVersion(
			XmlElement item,
			VersionItemOptions versionItemInstructions,
			XmlDocument outDom,
			ItemCriteria itemCriteria,
			Dictionary<string, string> oldIdsNewIds,
			Dictionary<string, HashSet<string>> newIdsGroupedByState,
			UpdateItemProxy updateItemProxy)
		{
			// Forwards to the versioning discipline object and passes this instance along with the
			// arguments.
			_myVersioningDiscipline.UpdateItemAfterVersion(this, item, versionItemInstructions, outDom, itemCriteria, oldIdsNewIds, newIdsGroupedByState, updateItemProxy);
		}

		/// <summary>
		/// Extract classification from an element and validate it against an <code>ItemType</code>.
		/// This <code>ItemType</code> should not be in a stage of deletion.
		/// </summary>
		/// <param name="callContext"></param>
		/// <param name="item"></param>
		/// <returns></returns>
		internal string ValidateClassification(CallContext callContext, XmlElement item)
		{
			// The classification taken from the item is accepted only if the class structure knows
			// it and it is top-level or a leaf. A node with both a parent and children throws
			// PropertyValue4ClassificationIsInvalidException with the item id and the rejected
			// value.
			string classification = ClassStructure.ConvertClassSpecificProperty(item, SystemPropertyName.classification);
			var it = this.ClassStructure.Item(classification);
            bool isValidForAssociatedType = it != null && (it.ParentStructureItem == null || it.IsLeaf);
			if (isValidForAssociatedType == false)
			{
				throw ServerExceptionFactory.Create(callContext.ErrorLookup,
						typeof(PropertyValue4ClassificationIsInvalidException),
						new FailedItemDetails(
							this.Name,
							CriteriaType.Id,
							item.GetAttribute(SystemPropertyName.id),
							new FailedPropertyDetails(callContext.Cache.GetPropertyInfoFromCache(this.Id, SystemPropertyName.classification), classification),
							item),
						callContext.GetItem);
			}

			// Returns the value as converted by ConvertClassSpecificProperty, not the raw
			// attribute text.
			return classification;
		}
	}
}
