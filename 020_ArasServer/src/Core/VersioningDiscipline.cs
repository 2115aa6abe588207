/*
 * Picks and carries out the versioning rules for an item type. VersioningDiscipline.Create chooses
 * a subclass from the type's versionable flag and discipline setting. Callers then ask that object
 * whether an update versions the item, which columns and joins to read, what new_version value to
 * store, and what SQL to add when floating or promoting. The new_version column holds
 * doVersionTrue ('0') when the next update should version and doVersionFalse ('1') otherwise. The
 * subclasses' column SQL turns that into a do_version flag, which GetDoVersionAspectInfo reads
 * back for DoVersionOnUpdate. Floating clauses travel as SqlFloatStatement pairs of a condition
 * fragment and the join text it needs.
 */
#pragma warning disable 1591

namespace Aras.Server.Core
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Xml;

  using Aras.IOM;
  using Aras.VisualBasic.CompilerServices;
  using System.Text;
  using System.Globalization;

  /// <summary>
  /// Carries a SQL condition fragment together with the join text it depends on, so float-clause
  /// builders can return both and merge them.
  /// </summary>
  internal class SqlFloatStatement
  {
    private string _clause;
    private string _joins;

    internal SqlFloatStatement(string clause, string joins)
    {
      this._clause = clause;
      this._joins = joins;
    }

    /// <summary>
    /// Starts both parts as empty text so later Append calls can concatenate onto it.
    /// </summary>
    internal SqlFloatStatement()
    {
      this._clause = string.Empty;
      this._joins = string.Empty;
    }

    /// <summary>
    /// Gives the starting clause for a float mode: null in AML mode and empty otherwise. Appending
    /// to a null clause still works because C# string concatenation treats null as empty.
    /// </summary>
    internal static string GetDefaultClause(FloatMode mode)
    {
      if (mode == FloatMode.AML)
      {
        return null;
      }
      else
      {
        return string.Empty;
      }
    }

    internal string Clause
    {
      get
      {
        return this._clause;
      }
      set
      {
        this._clause = value;
      }
    }

    internal string Joins
    {
      get
      {
        return this._joins;
      }
      set
      {
        this._joins = value;
      }
    }

    /// <summary>
    /// Concatenates both parts with no separator, so an appended clause must carry its own leading
    /// space or operator. FormSqlRequestForStateIds adds a leading space in Default mode.
    /// </summary>
    internal void Append(SqlFloatStatement value)
    {
      this._clause += value.Clause;
      this._joins += value.Joins;
    }
  }

  [Serializable]
  internal abstract class VersioningDiscipline
  {
    /// <summary>
    /// Values stored in the new_version column: '0' marks an item whose next update should create a
    /// new version, '1' one that should not. The do_version SQL in the subclasses inverts this into
    /// a true/false flag.
    /// </summary>
    protected const char doVersionTrue = '0';
    protected const char doVersionFalse = '1';

    internal abstract bool DoVersionOnUpdate(UpdatedItemInfoFromDb updatableItemInfo, XmlElement item, XML xmlUtils);

    /// <summary>
    /// A non-versionable type gets the never discipline whatever its discipline setting says. Any
    /// setting other than Baseline or Manual falls back to automatic.
    /// </summary>
    internal static VersioningDiscipline Create(ItemTypeInfo itInfo)
    {
      if (!itInfo.Is_versionable)
      {
        return new NeverVersioningDiscipline();
      }
      else
      {
        switch (itInfo.VersioningDiscipline)
        {
          case VersioningDisciplineType.Baseline:
            return new BaselineVersioningDiscipline();

          case VersioningDisciplineType.Manual:
            return new ManualVersioningDiscipline();

          default:
            return new AutomaticVersioningDiscipline();
        }
      }
    }

    /// <summary>
    /// An item sent with version="0" opts out of versioning. The comparison is ordinal, so only
    /// that exact string counts.
    /// </summary>
    protected static bool VersioningIsProhibitedForItem(XmlElement item)
    {
      return string.Equals(item.GetAttribute("version"), "0", StringComparison.Ordinal);
    }

    internal virtual bool LockNewInstanceOnVersion
    {
      get { return true; }
    }

    internal virtual bool UnlockOldInstanceOnVersion
    {
      get { return true; }
    }

    internal virtual bool AllowUpdateWithoutLock
    {
      get { return false; }
    }

    /// <summary>
    /// Extra SELECT columns read when an item is loaded for update. This is empty here; subclasses
    /// that need columns override it together with GetDoVersionAspectInfo and
    /// GetJoinsForUpdatableItemInfo.
    /// </summary>
    internal virtual string GetColumnsForUpdatableItemInfo()
    {
      return "";
    }

    /// <summary>
    /// Returns null in the base class, so an override that casts doVersionAspect needs its
    /// discipline to also override this method.
    /// </summary>
    internal virtual UpdatedItemInfoFromDb.DoVersionAspectInfo GetDoVersionAspectInfo(IInnovatorDataSet rs)
    {
      return null;
    }

    internal virtual string GetJoinsForUpdatableItemInfo(ItemTypeInfo itemType, CallContext cco, string[] arr)
    {
      return "";
    }

    internal virtual bool IsAllowedForVersion(UpdatedItemInfoFromDb updatableItemInfo, XmlElement item)
    {
      return true;
    }

    /// <summary>
    /// Returns true and writes value only when the item carries a non-empty new_version property.
    /// Otherwise value keeps what was passed in, and the caller works out its own default.
    /// </summary>
    protected static bool UseNewValueFromClientOrLC(XmlElement item, ref char value)
    {
      bool haveValueToUse = false;

      bool xmlPropExists = XML.ItemPropertyExists(item, "new_version");
      if (xmlPropExists)
      {
        string propValue = XML.GetNodeElement(item, "new_version");
        if (string.IsNullOrEmpty(propValue))
        {
          haveValueToUse = false;
        }
        else
        {
          value = Conversions.ToChar(propValue);
          haveValueToUse = true;
        }
      }
      else
      {
        haveValueToUse = false;
      }

      return haveValueToUse;
    }

    /// <summary>
    /// The base default for a new item is '1', so its next update does not version it.
    /// </summary>
    internal virtual char GetNewVersionValueForNewItem(XmlElement item, XML xmlUtils)
    {
      return doVersionFalse;
    }

    internal virtual string GetNewVersionValueForNewItem(CopyItemOptions copyItemOptions)
    {
      return doVersionFalse.ToString();
    }

    internal virtual string GetSqlToSetNewVersionValueForUnlockedItem(InnovatorDBCommandParameterCollection pars)
    {
      return "";
    }

    /// <summary>
    /// Only acts for states that set is_released. release_date is stamped with the current time
    /// when it is still null. effective_date is stamped only when both dates are null, because the
    /// CASE expressions read the row's values from before this update. Example: a first release
    /// stamps both dates; a later release keeps both old dates.
    /// </summary>
    internal virtual string GetSqlToSetVersionPropertiesOnPromote(
      LCSInfo lifeCycleState,
      SetItemStateInstructions instructions,
      IInnovatorDatabase connection,
      InnovatorDBCommandParameterCollection sqlParams
      )
    {
      string sql = null;
      if (lifeCycleState.Set_is_released)
      {
        sql = "release_date=CASE WHEN release_date IS NULL THEN " + connection.sqlNow() + " ELSE release_date END, "
          + @"effective_date=CASE WHEN release_date IS NULL AND effective_date IS NULL THEN " + connection.sqlNow()
          + " ELSE effective_date END";
      }
      else
      {
        sql = string.Empty;
      }
      return sql;
    }

    /// <summary>
    /// Points the item at the new ids and re-runs UpdateItem on the item's owning document, writing
    /// the response into outDom.
    /// </summary>
    internal virtual void UpdateItemAfterVersion(
      ItemTypeInfo itInfo,
      XmlElement item,
      VersionItemOptions versionItemInstructions,
      XmlDocument outDom,
      ItemCriteria itemCriteria,
      Dictionary<string, string> oldIdsNewIds,
      Dictionary<string, HashSet<string>> newIdsGroupedByState,
      UpdateItemProxy updateItemProxy)
    {
      UpdateItemAfterVersion_SetIdListAttribute(item, itemCriteria.CriteriaType, oldIdsNewIds.Values.ToArray());
      UpdateItemInstructions updateItemInstructions = new UpdateItemInstructions();
      updateItemInstructions.AllowDoVersion = false; //because this an internal call of UpdateItem which should not do versioning.
      updateItemInstructions.IgnorePermissions = versionItemInstructions.IgnorePermissions;
      updateItemInstructions.AllowUpdateWithoutLock = versionItemInstructions.AllowUpdateWithoutLock;
      updateItemProxy.UpdateItem(item.OwnerDocument, updateItemInstructions, outDom);
    }

    /// <summary>
    /// The base floating clause is just the mode's default, with the caller's joins passed through
    /// unchanged.
    /// </summary>
    internal virtual SqlFloatStatement GetSqlClauseToFloatViaSQL(
      CallContext cco,
      ItemTypeInfo itemType,
      string joins,
      InnovatorDBCommandParameterCollection pars,
      FloatMode floatMode)
    {
      return new SqlFloatStatement(SqlFloatStatement.GetDefaultClause(floatMode), joins);
    }

    /// <summary>
    /// With Id criteria only the first id is used, so ids must hold at least one entry. Other
    /// criteria replace id and where with a comma-joined idlist; for example, ids {A, B} give
    /// idlist="A,B".
    /// </summary>
    protected static void UpdateItemAfterVersion_SetIdListAttribute(XmlElement item, ItemCriteriaType criteriType, IList<string> ids)
    {
      if (ItemCriteriaType.Id == criteriType)
      {//we've got just one id to update so we should not use idlist as is
        item.RemoveAttribute("idlist");
        item.RemoveAttribute("where");
        item.SetAttribute("id", ids[0]);
      }
      else
      {
        item.RemoveAttribute("id");
        item.RemoveAttribute("where");
        item.SetAttribute("idlist", string.Join(",", ids));
      }
    }

  }

  [Serializable]
  internal class AutomaticVersioningDiscipline : VersioningDiscipline
  {
    /// <summary>
    /// Versions only when the stored row asks for it (new_version is not '1') and the request did
    /// not send version="0".
    /// </summary>
    internal override bool DoVersionOnUpdate(UpdatedItemInfoFromDb updatableItemInfo, XmlElement item, XML xmlUtils)
    {
      bool result;
      // The cast relies on this discipline's GetDoVersionAspectInfo having built the aspect.
      DoVersionAspectInfo doVersionAspect = (DoVersionAspectInfo)updatableItemInfo.doVersionAspect;
      result = doVersionAspect.doVersion && !VersioningIsProhibitedForItem(item);
      return result;
    }

    internal override string GetColumnsForUpdatableItemInfo()
    {
      // Reads the instance table through alias i. A new_version of '1' gives do_version '0'; any
      // other value, including '0', gives '1'.
      return @"CASE WHEN i.new_version='1' THEN '0' ELSE '1' END do_version";
    }

    internal override UpdatedItemInfoFromDb.DoVersionAspectInfo GetDoVersionAspectInfo(IInnovatorDataSet rs)
    {
      return new DoVersionAspectInfo(rs);
    }

    private class DoVersionAspectInfo : UpdatedItemInfoFromDb.DoVersionAspectInfo
    {
      internal bool doVersion;

      internal DoVersionAspectInfo(IInnovatorDataSet rs)
      {
        doVersion = Conversions.ToBoolean(rs["do_version", false]);
      }
    }

    /// <summary>
    /// A value from the client or lifecycle wins. Otherwise an unlocked new item gets '0', so its
    /// first update versions it, while an item created with locked_by_id set gets '1'.
    /// </summary>
    internal override char GetNewVersionValueForNewItem(XmlElement item, XML xmlUtils)
    {
      char value = '\0';
      if (UseNewValueFromClientOrLC(item, ref value)) return value;

      string lockedById = xmlUtils.GetRelId(item, "locked_by_id");
      if (string.IsNullOrEmpty(lockedById))
      {
        value = doVersionTrue;
      }
      else
      {
        value = doVersionFalse;
      }

      return value;
    }

    /// <summary>
    /// Applies the same rule to copies: a copy that will be locked gets '1', and an unlocked copy
    /// gets '0'.
    /// </summary>
    internal override string GetNewVersionValueForNewItem(CopyItemOptions copyItemOptions)
    {
      char value = '\0';
      if (copyItemOptions.LockItem)
      {
        value = doVersionFalse;
      }
      else
      {
        value = doVersionTrue;
      }

      return value.ToString();
    }

    internal override string GetSqlToSetNewVersionValueForUnlockedItem(InnovatorDBCommandParameterCollection pars)
    {
      pars.Add("@version", InnovatorDataType.boolean_, doVersionTrue);
      return "[new_version] = @version";
    }

    /// <summary>
    /// Flattens the new ids from every state group, then runs UpdateItem with versioning turned
    /// off. It writes new_version='1' on those ids, so later updates edit them in place until
    /// new_version is reset.
    /// </summary>
    internal override void UpdateItemAfterVersion(
      ItemTypeInfo itInfo,
      XmlElement item,
      VersionItemOptions versionItemInstructions,
      XmlDocument outDom,
      ItemCriteria itemCriteria,
      Dictionary<string, string> oldIdsNewIds,
      Dictionary<string, HashSet<string>> newIdsGroupedByState,
      UpdateItemProxy updateItemProxy)
    {
      List<string> newIds = new List<string>();
      List<string> oldIds = new List<string>();

      // Only the values are used and the state keys are ignored; an id present in two groups is
      // added twice.
      foreach (KeyValuePair<string, HashSet<string>> kvp in newIdsGroupedByState)
      {
        HashSet<string> ids = kvp.Value;
        newIds.AddRange(ids);
      }

      UpdateItemInstructions updateItemInstructions = new UpdateItemInstructions();
      updateItemInstructions.AllowDoVersion = false; //because this an internal call of UpdateItem which should not do versioning.
      updateItemInstructions.IgnorePermissions = versionItemInstructions.IgnorePermissions;

      XmlDocument soapDocument = item.OwnerDocument;

      // When this block runs, a fault in its response ends the method before the new ids are
      // updated.
      if (oldIds.Count > 0)
      {
        VersioningDiscipline.UpdateItemAfterVersion_SetIdListAttribute(item, itemCriteria.CriteriaType, oldIds);
        updateItemProxy.UpdateItem(soapDocument, updateItemInstructions, outDom);
        if (XML.HasAnyFault(outDom))
        {
          return;
        }
      }

      if (newIds.Count > 0)
      {
        XML.SetItemProperty(item, "new_version", doVersionFalse.ToString());
        VersioningDiscipline.UpdateItemAfterVersion_SetIdListAttribute(item, itemCriteria.CriteriaType, newIds);
        XmlDocument updateResponse = null;
        // A separate response document is used only when outDom already holds an earlier update's
        // response. Otherwise this single update writes straight into outDom.
        bool tmpXmlCreated = oldIds.Count > 0;
        if (tmpXmlCreated == true)
        {
          updateResponse = XML.CreateNewXMLDocument();
        }
        else
        {
          updateResponse = outDom;
        }

        updateItemProxy.UpdateItem(soapDocument, updateItemInstructions, updateResponse);


        if (tmpXmlCreated == true)
        {
          if (XML.HasAnyFault(updateResponse))
          {
            return;
          }

          // Move updated Items into the 'Result' of outDom
          XmlNode result = outDom.SelectSingleNode(
            "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");
          XmlNodeList k = updateResponse.SelectNodes(
            "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
          // Imports each Item from the second response into outDom's SOAP Body/Result, so the
          // caller sees both updates in one response. Envelope and Body are matched by local name,
          // in the SOAP namespace or in none.
          foreach (XmlNode onode in k)
          {
            result.AppendChild(outDom.ImportNode(onode, true));
          }
        }
      }
    }
  }

  [Serializable]
  internal class ManualVersioningDiscipline : VersioningDiscipline
  {
    /// <summary>
    /// Manual versioning never versions as a side effect of an update.
    /// </summary>
    internal override bool DoVersionOnUpdate(UpdatedItemInfoFromDb updatableItemInfo, XmlElement item, XML xmlUtils)
    {
      return false;
    }

    internal override SqlFloatStatement GetSqlClauseToFloatViaSQL(
      CallContext cco,
      ItemTypeInfo itemType,
      string joins,
      InnovatorDBCommandParameterCollection pars,
      FloatMode floatMode)
    {
      return new SqlFloatStatement(SqlFloatStatement.GetDefaultClause(floatMode), joins);
    }

  }

  [Serializable]
  internal class NeverVersioningDiscipline : VersioningDiscipline
  {
    /// <summary>
    /// Never versions on update. IsAllowedForVersion refuses explicit versioning, and promotion
    /// adds no release-date SQL.
    /// </summary>
    internal override bool DoVersionOnUpdate(UpdatedItemInfoFromDb updatableItemInfo, XmlElement item, XML xmlUtils)
    {
      return false;
    }

    internal override SqlFloatStatement GetSqlClauseToFloatViaSQL(
      CallContext cco,
      ItemTypeInfo itemType,
      string joins,
      InnovatorDBCommandParameterCollection pars,
      FloatMode floatMode)
    {
      return new SqlFloatStatement(SqlFloatStatement.GetDefaultClause(floatMode), joins);
    }

    internal override string GetSqlToSetVersionPropertiesOnPromote(
      LCSInfo lifeCycleState,
      SetItemStateInstructions instructions,
      IInnovatorDatabase connection,
      InnovatorDBCommandParameterCollection sqlParams)
    {
      return string.Empty;
    }

    internal override bool IsAllowedForVersion(UpdatedItemInfoFromDb updatableItemInfo, XmlElement item)
    {
      return false;
    }
  }

  [Serializable]
  internal class BaselineVersioningDiscipline : VersioningDiscipline
  {
    /// <summary>
    /// All three must hold: the row is current, its new_version is not '1', and the nearest
    /// ItemType parent is released. Unlike the automatic discipline, a client's version="0" is not
    /// checked here.
    /// </summary>
    internal override bool DoVersionOnUpdate(UpdatedItemInfoFromDb updatableItemInfo, XmlElement item, XML xmlUtils)
    {
      bool result;
      DoVersionAspectInfo doVersionAspect = (DoVersionAspectInfo)updatableItemInfo.doVersionAspect;
      result = (doVersionAspect.isCurrent && doVersionAspect.doVersion && doVersionAspect.parentIsReleased);
      return result;
    }

    /// <summary>
    /// New instances are not locked after versioning, and AllowUpdateWithoutLock lets updates go
    /// through without a lock.
    /// </summary>
    internal override bool LockNewInstanceOnVersion
    {
      get { return false; }
    }

    internal override bool AllowUpdateWithoutLock
    {
      get { return true; }
    }

    internal override string GetColumnsForUpdatableItemInfo()
    {
      // Needs alias i for the item and alias p for its source item; GetJoinsForUpdatableItemInfo
      // supplies p.
      return @"case when i.new_version='1' then '0' else '1' end do_version, i.is_current is_current, p.is_released parent_is_released";
    }

    internal override UpdatedItemInfoFromDb.DoVersionAspectInfo GetDoVersionAspectInfo(IInnovatorDataSet rs)
    {
      return new DoVersionAspectInfo(rs);
    }

    private class DoVersionAspectInfo : UpdatedItemInfoFromDb.DoVersionAspectInfo
    {
      internal bool doVersion;
      internal bool isCurrent;
      internal bool parentIsReleased;

      internal DoVersionAspectInfo(IInnovatorDataSet rs)
      {
        this.isCurrent = Conversions.ToBoolean(rs["is_current", false]);
        this.doVersion = Conversions.ToBoolean(rs["do_version", false]);
        this.parentIsReleased = Conversions.ToBoolean(rs["parent_is_released", false]);
      }
    }

    /// <summary>
    /// Explicit versioning is allowed only while the parent item is released, as read from
    /// parent_is_released.
    /// </summary>
    internal override bool IsAllowedForVersion(UpdatedItemInfoFromDb itemInfo, XmlElement item)
    {
      DoVersionAspectInfo doVersionAspect = (DoVersionAspectInfo)itemInfo.doVersionAspect;
      return doVersionAspect.parentIsReleased;
    }

    /// <summary>
    /// Adds one INNER JOIN per parent, each linking the previous alias's source_id to the parent's
    /// id. Intermediate aliases are p0, p1 and so on, and the last takes topParentTableAlias.
    /// Example: alias i with chain [R2, Part] gives JOIN R2's table p0 ON i.source_id = p0.id, then
    /// JOIN Part's table p ON p0.source_id = p.id.
    /// </summary>
    private static string GenerateJoinsOnParentTypes(
      IList<ItemTypeInfo> parentsChain,
      IInnovatorDatabase conn,
      string instanceTableAlias,
      string topParentTableAlias)
    {
      StringBuilder sqlJoins = new StringBuilder();
      string prevAlias = instanceTableAlias;
      // Index of the last parent; an empty chain produces no joins.
      int currentParentChainItNum = parentsChain.Count - 1;

      for (int i = 0; i <= currentParentChainItNum; i++)
      {
        string currentParentTypeInstanceTable = parentsChain[i].Instance_data;
        string currentParentAlias = null;

        if (i == currentParentChainItNum)
        {
          //topmost parent alias should be taken from outside
          currentParentAlias = topParentTableAlias;
        }
        else
        {
          currentParentAlias = "p" + i.ToString(CultureInfo.InvariantCulture);
        }

        sqlJoins.AppendLine("INNER JOIN " + conn.GetTableName(currentParentTypeInstanceTable)
          + " " + currentParentAlias
          + " ON " + prevAlias + ".source_id = " + currentParentAlias + ".id");
        prevAlias = currentParentAlias;
      }
      return sqlJoins.ToString();
    }

    /// <summary>
    /// Builds list with parent type ids for all generations:
    /// 1. if nearest parent is not present, return null;
    /// 2. if nearest parent is Relationship type, that relationship should be added and possibly additonal relationship presence should be checked;
    /// 3. if nearest parent is ItemType, add it and return
    /// </summary>
    private static List<ItemTypeInfo> GetParentTypesChain(Cache cache, ItemTypeInfo aType)
    {
      // Walks source_id upward through relationship types until it reaches a type that is not a
      // relationship, so the last entry is always that type. Example: R1 sourced by R2, which is
      // sourced by Part, gives [R2, Part].
      List<ItemTypeInfo> parentsChain = new List<ItemTypeInfo>();

      RelationshipTypeInfo nearestParentRelshipInfo = cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.RelationshipTypeId, aType.Id);

      // The null return makes callers skip the parent joins entirely.
      if (string.IsNullOrEmpty(nearestParentRelshipInfo.Source_id))
      {
        return null;
      }

      ItemTypeInfo ancestorType = cache.GetItemTypeFromCache(CriteriaType.Id, nearestParentRelshipInfo.Source_id);
      parentsChain.Add(ancestorType);

      // Each step looks up the current ancestor as a relationship type, so a chain of relationship
      // parents is followed to its end.
      while (ancestorType.Is_relationship)
      {
        RelationshipTypeInfo nextParentRelshipInfo = cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.RelationshipTypeId, ancestorType.Id);
        ancestorType = cache.GetItemTypeFromCache(CriteriaType.Id, nextParentRelshipInfo.Source_id);
        parentsChain.Add(ancestorType);
      }
      return parentsChain;
    }

    /// <summary>
    /// Starts from the base clause (null in AML mode, empty otherwise). Only when the type versions
    /// on property float does it replace the joins with the parent chain and append a
    /// released-state filter on the topmost parent, aliased p.
    /// </summary>
    internal override SqlFloatStatement GetSqlClauseToFloatViaSQL(
      CallContext callContext,
      ItemTypeInfo itemType,
      string joins,
      InnovatorDBCommandParameterCollection pars,
      FloatMode floatMode)
    {
      SqlFloatStatement result = base.GetSqlClauseToFloatViaSQL(callContext, itemType, joins, pars, floatMode);
      if (itemType.VersionItemOnPropertyFloat)
      {
        //We should version parent version item of the relationship, not relationship  itself.
        //In this case we should float parent versions if current state of nearest parent item is released.
        //For this purpose we must skip already found relationship types and use nearest parent which is Item type.
        //Let's go up while we reach item type.
        Cache cache = callContext.Cache;
        //this is the ordered childless chain of parents starting with parent itself.
        List<ItemTypeInfo> parentsChain = GetParentTypesChain(cache, itemType);
        if (parentsChain == null)
        {
          return result;
        }
        ItemTypeInfo superNearestItemTypeParent = parentsChain[parentsChain.Count - 1];

        InnovatorDatabase inndb = callContext.DB.InnDatabase;

        // The item's own table name also serves as its alias, so the filter columns and the first
        // join refer to it by that name.
        string instanceTableAlias = inndb.GetTableName(itemType.Instance_data);
        string topParentTableAlias = "p";

        // Replaces the caller's joins rather than adding to them.
        result.Joins = GenerateJoinsOnParentTypes(parentsChain, inndb, instanceTableAlias, topParentTableAlias);

        //Now we got ancestral item type and should get lifecycle map to get list of state ids
        LCMapsList maps = superNearestItemTypeParent.GetLifeCycles(callContext.Cache);

        List<string> availibleStateIdList = FillStateIds(callContext.Cache, maps);

        // If no lifecycle state of the parent sets is_released, no filter is appended and only the
        // joins change.
        if (availibleStateIdList.Count > 0)
        {
          result.Append(FormSqlRequestForStateIds(
            callContext.DB.InnDatabase,
            callContext.ErrorLookup,
            instanceTableAlias,
            topParentTableAlias,
            floatMode,
            availibleStateIdList.ToArray(),
            pars,
            itemType.ItemsAffectedByFloating));
        }
      }
      return result;
    }

    internal static SqlFloatStatement FormSqlRequestForStateIds(IInnovatorDatabase innovatorDatabase
      , IErrorLookup errorLookup
      , string instanceTableAlias
      , string topParentTableAlias
      , FloatMode floatMode
      , IList<string> stateIds
      , InnovatorDBCommandParameterCollection pars
      , ItemsAffectedByFloating itemsAffectedByFloating)
    {
      SqlFloatStatement result = new SqlFloatStatement();

      // A unique name derived from the alias keeps this parameter from clashing with others
      // already in pars.
      string doVersionParamName = innovatorDatabase.GetUniqueParameterName(instanceTableAlias, "doVersion", pars);
      pars.Add(doVersionParamName, InnovatorDataType.boolean_, doVersionTrue);

      string unexistingStateIdParamName = "@unexistingStateId";
      string currentStateColumn = topParentTableAlias + ".[current_state]";
      // Passes current_state through the database's null function with a placeholder parameter, so
      // rows whose parent has no state still give the state criteria a value to test.
      string safeCurrentState = innovatorDatabase.sqlNull() + "(" + currentStateColumn + ", " + unexistingStateIdParamName + ")";

      pars.Add(unexistingStateIdParamName, InnovatorDataType.item_, "");      
      // ItemCriteria turns the state ids into a SQL condition on that expression, and its
      // parameter is added to pars under a fixed name.
      ItemCriteria itemCriteria = new ItemCriteria(errorLookup, safeCurrentState, stateIds);
      itemCriteria.ParamName = "@lc_states_for_aml_float";

      pars.Add(itemCriteria);
      string filterCondition =
        instanceTableAlias + ".[new_version] = " + doVersionParamName
        + " AND "
        + itemCriteria.SqlClause;

      if (itemsAffectedByFloating == ItemsAffectedByFloating.ItemsInCurrentConfiguration)
      {
        string isCurrentParamName = innovatorDatabase.GetUniqueParameterName(instanceTableAlias, "is_current", pars);
        filterCondition += " AND " + instanceTableAlias + ".[is_current] = " + isCurrentParamName;
        pars.Add(isCurrentParamName, InnovatorDataType.boolean_, "1");
      }

      if (floatMode == FloatMode.Default)
      {
        result.Clause += " NOT (" + filterCondition + ")";
      }
      else if (FloatMode.AML == floatMode)
      {
        result.Clause += filterCondition;
      }

      return result;
    }

    /// <summary>
    /// Collects the ids of every state, across all given lifecycle maps, that sets is_released. A
    /// state shared by two maps appears twice. The initial capacity is only a sizing estimate.
    /// </summary>
    internal static List<string> FillStateIds(Cache cache, LCMapsList lifeCycleMaps)
    {
      List<string> stateIds = new List<string>(lifeCycleMaps.Count * 10);

      for (int i = 0; i <= lifeCycleMaps.Count - 1; i++)
      {
        LCStatesList lifeCycleStates = lifeCycleMaps[i].GetStates(cache);
        for (int j = 0; j <= lifeCycleStates.Count - 1; j++)
        {
          LCSInfo lcseInfo = lifeCycleStates[j];

          if (lcseInfo.Set_is_released)
          {
            stateIds.Add(lcseInfo.Id);
          }
        }
      }

      return stateIds;
    }

    /// <summary>
    /// With arr null, joins item alias i up the parent chain to p, or returns no joins when there
    /// is no parent. Otherwise joins i to a UNION of the listed instance tables aliased p, so the
    /// source can sit in any of them.
    /// </summary>
    internal override string GetJoinsForUpdatableItemInfo(ItemTypeInfo itemType, CallContext cco, string[] arr)
    {
      string joins;
      if (arr == null)
      {
        //We should version parent version item of the relationship, not relationship  itself.
        //In this case we should float parent versions if current state of nearest parent item is released.
        //For this purpose we must skip already found relationship types and use nearest parent which is Item type.
        //Let's go up while we reach item type.
        //this is the ordered childless chain of parents starting with parent itself.
        List<ItemTypeInfo> parentsChain = GetParentTypesChain(cco.Cache, itemType);
        if (parentsChain == null)
        {
          return "";
        }

        joins = GenerateJoinsOnParentTypes(parentsChain, cco.DB.InnDatabase, "i", "p");
      }
      else
      {
        //Here we should float all hierarcy types, no matter what their state is.
        joins = "INNER JOIN (" + GenerateUnionForUpdatableItemInfo(arr) + ") AS p ON i.source_id = p.id";
      }
      return joins;
    }

    /// <summary>
    /// Each table contributes its id and IS_RELEASED columns, which GetColumnsForUpdatableItemInfo
    /// reads as p.is_released. The table names go into the SQL text as given.
    /// </summary>
    private static string GenerateUnionForUpdatableItemInfo(IList<string> instanceTables)
    {
      string[] resultArr = new string[instanceTables.Count];
      for (int i = 0; i <= instanceTables.Count - 1; i++)
      {
        resultArr[i] = "\r\nSELECT id, \r\n       IS_RELEASED \r\nFROM   " + instanceTables[i] + "\r\n";
      }

      return string.Join(" UNION ", resultArr);
    }

    /// <summary>
    /// Unlike the automatic discipline, a new item defaults to '0' whether or not it is locked,
    /// unless the client or lifecycle supplies a value.
    /// </summary>
    internal override char GetNewVersionValueForNewItem(XmlElement item, XML xmlUtils)
    {
      char value = '\0';
      if (UseNewValueFromClientOrLC(item, ref value)) return value;
      return doVersionTrue;
    }

    /// <summary>
    /// Returns the column name new_version rather than a literal value, unlike the base and
    /// automatic versions.
    /// </summary>
    internal override string GetNewVersionValueForNewItem(CopyItemOptions copyItemOptions)
    {
      return "new_version";
    }
  }

}
