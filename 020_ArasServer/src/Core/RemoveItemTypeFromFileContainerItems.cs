/*
 * Runs before ItemTypes are deleted to detach them from the file container item poly type. It gets
 * the ids to remove for the deleted types and returns early if there are none. Otherwise it clears
 * file container locators for every existing instance of each deleted type and then deletes those
 * Morphae relationships from the FileContainerItems ItemType as super user.
 */
using Aras.Server.Core.Files;

namespace Aras.Server.Core{
  internal class RemoveItemTypeFromFileContainerItems : CCProxy, IInternalMethod{
    internal RemoveItemTypeFromFileContainerItems(CallContext callContext):base(callContext){}

    public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData){
      var onBeforeDeleteEventArgs = (OnBeforeDeleteEventArgs)eventData;
      // eventData must be OnBeforeDeleteEventArgs; its IdList is handled as ItemType ids
      // throughout.
      var itemIds = System.Linq.Enumerable.ToArray(onBeforeDeleteEventArgs.IdList);
      var database = CCO.DB.InnDatabase;
      var itemTypeIds = CommonFileMethods.GetFileContainerItemsMorphaeIds(CCO, database, itemIds);
      // An empty result means none of the deleted types are registered as file container types, so
      // nothing is changed.
      if (itemTypeIds.Length == 0){
        return;
      } //There were not File Container Items

      // Locators are cleared before the Morphae are deleted, and this covers every id in the
      // deleted list, not only those that matched.
      this.DeleteFileContainerLocatorsForAllInstances(database, itemIds);

      // The idlist is the comma-joined set of ids returned above, sent as a delete of Morphae
      // relationships under the special item type.
      string aml = 
      "<Item type='ItemType' action='edit' id='" + CommonFileMethods.SpecialItemTypes["FileContainerItems"] + "' doGetItem='0'>" +
      "\t<Relationships>" +
      "\t\t<Item type='Morphae' action='delete' idlist='" + string.Join(",", itemTypeIds) + "' />" +
      "\t</Relationships>" +
      "</Item>";

      CommonFileMethods.ApplyAmlAsSuperUser(this.CCO.ApplyItem, aml);
    }

    private void DeleteFileContainerLocatorsForAllInstances(InnovatorDatabase connection, System.Collections.Generic.IEnumerable<string> itemTypeIdsToDelete){
      foreach (string id in itemTypeIdsToDelete){
        ItemTypeInfo itemType = this.CCO.Cache.GetItemTypeFromCache(CriteriaType.ID, id);
        var sql = "SELECT id FROM " + connection.GetTableName(itemType);
        InnovatorDataSet instances = connection.ExecuteSelectCommand(sql);
        // A type whose table has no rows is skipped.
        if (instances.Eof){
          continue;
        }

        // One id is read per row while the cursor advances, filling an array sized to the row
        // count.
        var instanceIdsToDelete = new string[instances.RowsNumber];
        for (int i = 0; i <= (instances.RowsNumber - 1); i++){
          instanceIdsToDelete[i] = (string)instances["id"];
          instances.MoveNext();
        }

        var action = new FileContainerItemsOnBeforeDelete(this.CCO);
        // FileContainerItemsOnBeforeDelete receives all instance ids of the type at once, as if
        // those instances were being deleted.
        action.Main(null, null, new OnBeforeDeleteEventArgs(null, instanceIdsToDelete));
      }
    }
  }
}
