/*
 * Handles item requests for one call context. It creates an item only when a lookup of the same
 * request finds nothing, lists the items that reference a given item through item-typed
 * properties, and computes sort orders for new relationships. The remaining methods forward lock,
 * unlock, purge and relationship calls to other services. All work goes through the CCO services,
 * the database and the XML helpers inherited from CCProxy. CreateItem may swap the caller's
 * request document for a file loaded from the export folder, and GetExportFilePath keeps that file
 * inside the folder.
 */
using System;
using System.Collections.Generic;
using System.Web.Services;
using System.Xml;
using System.Linq;
using System.Diagnostics.CodeAnalysis;
using Microsoft.VisualBasic;
using Aras.VisualBasic.CompilerServices;
using Aras.Server.Core;
using Aras.Server.Licensing;

namespace Aras.Server.Core {
  /// <summary>
  /// Works only through the services that CCProxy exposes; the class keeps no state of its own.
  /// </summary>
  public class ItemMethods : CCProxy {

    internal ItemMethods(CallContext callContext) : base(callContext) {
    }

    /// <summary>
    /// Same as the three-argument overload, with no additional add information (null).
    /// </summary>
    internal void CreateItem(ref System.Xml.XmlDocument itemDom, ref System.Xml.XmlDocument responseDom) {
      CreateItem(ref itemDom, null, ref responseDom);
    }

    /// <summary>
    /// Because itemDom is passed by ref, a request carrying a file attribute leaves the caller
    /// holding the document loaded from the export folder, not the one it sent. The item is added
    /// only when the get step reports a fault or returns nothing; an existing match leaves its get
    /// result in responseDom.
    /// </summary>
    internal void CreateItem(ref System.Xml.XmlDocument itemDom, AddItemProxy.AddItemImplementationAdditionalInfo additionalItemInfo, ref System.Xml.XmlDocument responseDom) {
      System.Xml.XmlElement root = CCO.XML.GetNotNullRequestItem(itemDom);
      string xmlFile = root.GetAttribute("file");
      // Example: file="parts" loads "<export folder>\parts.xml", and the request item is then
      // re-read from that document.
      if (!string.IsNullOrEmpty(xmlFile)) {
        itemDom = CreateXMLDocument();
        itemDom.Load(GetExportFilePath(Utilities.ServerMapPath("../export"), xmlFile));
        root = CCO.XML.GetNotNullRequestItem(itemDom);
      }

      // Both variables point at one document, so the get result is written into responseDom, and
      // the same document is then passed to AddItem when the add runs.
      System.Xml.XmlDocument itemResponseDom = responseDom;
      GetItemInternal(itemDom, itemResponseDom);
      if (XML.HasAnyFault(itemResponseDom) || string.IsNullOrEmpty(itemResponseDom.InnerXml)) {
        CCO.AddItem.AddItem(itemDom, additionalItemInfo, responseDom);
        XML.HasAnyFault(responseDom);
      }
    }

    /// <summary>
    /// GetFullPath resolves any ".." in fileName before the check. The result must then start with
    /// the export folder followed by a separator, compared ignoring case. Example: "..\web"
    /// resolves outside the folder and raises ArgumentException. The trailing separator stops a
    /// sibling folder such as "export2" from passing as "export".
    /// </summary>
    private static string GetExportFilePath(string exportFolder, string fileName) {
      string basePath = System.IO.Path.GetFullPath(exportFolder);
      // Strings.Left keeps one character, a single backslash separator. ".xml" is always appended,
      // so callers pass the name without an extension.
      string fullPath = System.IO.Path.GetFullPath(exportFolder + Strings.Left("\\\\", 1) + fileName + ".xml");
      string prefix = basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal)
        ? basePath
        : basePath + System.IO.Path.DirectorySeparatorChar;
      if (!fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)) {
        throw new ArgumentException("The file must be located in the export folder.", "fileName");
      }
      return fullPath;
    }

    /// <summary>
    /// Runs two levels of queries. First it finds every property whose data source is the request's
    /// ItemType. Then, for each one, it searches the owning ItemType's table for rows whose
    /// property column holds the request id. Each distinct row id is appended as &lt;Item id
    /// type&gt; under the element returned by MakeBordersInternal. A null document raises
    /// ArgumentNullException, and the request item must carry an id.
    /// </summary>
    public void GetAffectedItems(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom) {
      if (inDom == null) {
        throw new ArgumentNullException("inDom");
      }
      if (outDom == null) {
        throw new ArgumentNullException("outDom");
      }
      System.Xml.XmlElement reqRootNode = CCO.XML.GetNotNullRequestItem(inDom);
      ItemTypeInfo req_it_info = CCO.Cache.GetItemTypeFromCache(reqRootNode);
      string id;
      id = CCO.XML.GetNotEmptyId(reqRootNode);
      // Returns the owning type name, its instance table name and the property name. Properties
      // that belong to the ItemType whose id is bound to @search_center_it_id are skipped.
      string cmd_clw = "\r\nSELECT [NAME], \r\n       [INSTANCE_DATA], \r\n       [NAME2] \r\nFROM   " + InnDatabase.GetTableName("ITEMTYPE") + ", \r\n       (SELECT [SOURCE_ID] AS [ID2], \r\n               [NAME]      AS [NAME2] \r\n        FROM   " + InnDatabase.GetTableName("PROPERTY") + "\r\n        WHERE  [DATA_SOURCE] = @id) AS [A1] \r\nWHERE  ITEMTYPE.[ID] = [A1].[ID2] \r\nAND    [A1].[ID2] <> @search_center_it_id ";
      InnovatorDBCommandParameterCollection parameterCollection = new InnovatorDBCommandParameterCollection();
      // @id is added first, so it sits at index 0. The loop below rebinds parameterCollection[0]
      // to the item id, and reordering these Add calls would break that.
      parameterCollection.Add("@id", InnovatorDataType.item_, req_it_info.Id);
      parameterCollection.Add("@search_center_it_id", InnovatorDataType.item_, "B5048D604A6A4D53B3FC6C3BF3D81157");

      InnovatorDataSet resBefore_rs = InnDatabase.ExecuteSelectCommand(cmd_clw, parameterCollection);
      System.Xml.XmlElement root = CCProxy.MakeBordersInternal(outDom);
      List<string> items = new List<string>();
      while (!resBefore_rs.Eof) {
        string mIT = Conversions.ToString(resBefore_rs["name"]);
        string mPN = Conversions.ToString(resBefore_rs["name2"]);
        // req_it_info is reused here for the referencing ItemType, found by name.
        req_it_info = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, mIT);
        string mtableName = InnDatabase.GetTableName(req_it_info.Instance_data);
        // The property name becomes a column name in the SQL text. The item id stays a bound
        // parameter.
        cmd_clw = "\r\nSELECT [ID] \r\nFROM   " + mtableName + "\r\nWHERE  " + mPN + " = @id";
        parameterCollection[0].Value = id;
        InnovatorDataSet resBef_rs = InnDatabase.ExecuteSelectCommand(cmd_clw, parameterCollection);
        while (!resBef_rs.Eof) {
          string mId = Conversions.ToString(resBef_rs[0]);
          // The list removes duplicates across all properties and types. An id found through
          // several references is output once, typed by the first match.
          if (!items.Contains(mId)) {
            items.Add(mId);
            System.Xml.XmlElement elItem = outDom.CreateElement("Item");
            elItem.SetAttribute("id", mId);
            elItem.SetAttribute("type", mIT);
            root.AppendChild(elItem);
          }
          resBef_rs.MoveNext();
        }
        resBefore_rs.MoveNext();
      }
    }

    /// <summary>
    /// Returns the next free value, not the maximum: the highest SORT_ORDER among rows with this
    /// SOURCE_ID, passed through GetNextSortOrder. Example: an existing maximum of 256 gives 384.
    /// </summary>
    internal int GetMaxSortOrder(string tableName, string sourceId) {
      InnovatorDBCommandParameterCollection dbParams = new InnovatorDBCommandParameterCollection();
      InnovatorDataSet resultSet = null;
      InnovatorDatabase innDB = InnDatabase;
      int maxVal = 0;

      dbParams.Add("@id", InnovatorDataType.item_, sourceId);
      string cmd = " SELECT MAX([SORT_ORDER]) AS [MAX_SORT_ORDER]" +
                   "  FROM "+ tableName + " WHERE [SOURCE_ID]=@id";
      resultSet = innDB.ExecuteSelectCommand(cmd, dbParams);
      maxVal = Conversions.ToInteger(resultSet["max_sort_order", 0]);
      return GetNextSortOrder(maxVal);
    }

    /// <summary>
    /// Adds a fixed step of 128 in a checked context. A sum above int.MaxValue (for example
    /// 2147483600 + 128) raises OverflowException, and the catch turns it into an
    /// InnovatorServerException. That exception carries a general server fault and the looked-up
    /// sort-order-limit message.
    /// </summary>
    internal int GetNextSortOrder(int currentValue) {
      XmlDocument FaultResponseDom;
      try {
        return checked(currentValue + 128);
      }
      catch (Exception) {
        FaultResponseDom = XML.CreateNewXMLDocument();
        XML.SetErrorMessage(FaultResponseDom, FaultCodes.Aras_GeneralServerFault,
          CCO.ErrorLookup.Lookup("AddRelationshipEx_InternalErrorSortOrderLimitOver"),
          "sort_order limit exceeded");
        throw new InnovatorServerException(FaultResponseDom);
      }
    }

    /// <summary>
    /// Forwards to LockUnlock, passing the database and the service objects it needs from CCO.
    /// </summary>
    public void UnlockItem(System.Xml.XmlDocument itemDom, System.Xml.XmlDocument responseDom) {
      CCO.LockUnlock.UnlockItem(
        CCO.DB.InnDatabase,
        CCO.XML,
        CCO.Cache,
        CCO.Variables,
        CCO.ErrorLookup,
        CCO.ServerEvents,
        CCO.GetItem,
        CCO.DeleteItem,
        itemDom,
        responseDom);
    }

    [Obsolete("Obsolete starting from 9.3 SP5. Use CCO.DeleteItem.PurgeItem instead.")]
    public void PurgeItem(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom) {
      CCO.DeleteItem.PurgeItem(inDom, outDom, false);
    }

    [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
    [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
    [Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
    public void AddRelationship(ref System.Xml.XmlDocument relationshipDom, ref System.Xml.XmlDocument responseDom) {
      // The ref parameters are never reassigned; the call passes true, an empty string and null as
      // its remaining arguments.
      CCO.AddItem.AddRelationshipEx(relationshipDom, responseDom, true, "", null);
    }

    [Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
    public void LockItem(System.Xml.XmlDocument itemDom, System.Xml.XmlDocument responseDom) {
      // Unlike UnlockItem, it also passes AddItem and Permissions.
      CCO.LockUnlock.LockItem(
        CCO.DB.InnDatabase,
        CCO.XML,
        CCO.Cache,
        CCO.Variables,
        CCO.ErrorLookup,
        CCO.ServerEvents,
        CCO.GetItem,
        CCO.AddItem,
        CCO.Permissions,
        itemDom,
        responseDom);
    }

    [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#")]
    [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
    [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "is"), Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
    public bool isLocked(ref string itemTypeId, ref string itemId, ref System.Xml.XmlDocument outDom) {
      // The ref parameters are read only; nothing is written back to them.
      return CCO.LockUnlock.IsLocked(CCO.DB.InnDatabase, CCO.Cache, CCO.Variables, CCO.ErrorLookup, itemTypeId, itemId, outDom);
    }
  }
}
