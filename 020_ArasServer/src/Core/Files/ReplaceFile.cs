/*
 * Repoints every container item that references one File at another File id, then refreshes those
 * containers and raises their after-update handling. Main validates the request, loads the
 * container locators for the old file id, groups them by container item and runs one SQL UPDATE
 * per container, bracketed by history calls. It also collects container ids per item type. It then
 * reruns a get for each type through ApplyAML and passes the same grouping to
 * FileContainerItemsOnAfterUpdate. UpdateFileContainer builds the SQL and rewrites the property
 * list it is handed.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Aras.Server.Core.Files{
  internal class ReplaceFile : CCProxy, IInternalMethod{
    internal ReplaceFile(CallContext callContext):base(callContext){}

    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
    public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData){
      System.Xml.XmlElement requestElement = this.CCO.XML.GetNotNullRequestItem(inDom);

      string type = requestElement.GetAttribute("type");
      if (!string.Equals(type, "File")){
        throw new InnovatorServerException("Item 'type' attribute can have only 'File' value.");
      }

      string id = requestElement.GetAttribute("id");
      if (string.IsNullOrEmpty(id)){
        throw new ArgumentException("Attribute 'id' is missing in the request.");
      }

      string newId = requestElement.GetAttribute("newId");
      if (string.IsNullOrEmpty(newId)){
        throw new ArgumentException("Attribute 'newId' is missing in the request.");
      }

      // Locators are looked up by their file_id column equal to the old id; each row names a
      // container item, its item type and the property that holds the file.
      var criteria = new ItemCriteria(this.CCO.ErrorLookup, "file_id", new[] { id });

      IInnovatorDatabase database = this.CCO.DB.InnDatabase;
      IInnovatorDataSet locatorsDataSet = CommonFileMethods.GetInformationAboutFileContainerLocators(database, new[] { criteria }, null);
      // The indexer reads the current row, which is still the first because nothing has moved yet.
      // If the only locator's container is one of the two fixed ids, the method ends with no
      // update, history or event. With zero rows the loop below adds nothing and the AML becomes
      // just "<AML>\n</AML>".
      if ((locatorsDataSet.RowsNumber == 1) &&
        ((string.Equals((string)locatorsDataSet["container_id"], "264BF59008574F2FA38AF306AF7889CE")) ||
        (string.Equals((string)locatorsDataSet["container_id"], "7FCC332AE14D4556A9F8F76585CFCE16")))){
        return;
      }

      var locators = new List<FileContainerLocatorInfo>();
      while (!locatorsDataSet.Eof){
        var containerTypeId = (string)locatorsDataSet["container_type_id"];
        var containerId = (string)locatorsDataSet["container_id"];
        var containerPropertyName = (string)locatorsDataSet["container_property_name"];

        var currentLocatorInfo = new FileContainerLocatorInfo{
          ContainerTypeId = containerTypeId,
          ContainerId = containerId,
          ContainerPropertyName = containerPropertyName
        };

        locators.Add(currentLocatorInfo);

        locatorsDataSet.MoveNext();
      }

      // Grouping gives each container item a single UPDATE covering all its file properties.
      // Locators (T1,A,p1), (T1,A,p2) and (T1,B,p1) give group A with [p1,p2] and group B with
      // [p1].
      var groupedByItemLocators = locators.GroupBy(locator => locator.ContainerId);

      var actualReferences = new Dictionary<string, List<string>>();

      foreach (var locatorsGroup in groupedByItemLocators){
        ItemTypeInfo itemType = null;
        var properties = new List<string>();

        foreach (var locator in locatorsGroup){
          // The item type comes from the group's first locator only, so every locator in a group
          // is handled as that type. The container id is recorded once per group under its type
          // id; the example above yields T1 → [A,B].
          if (itemType == null){
            itemType = this.CCO.Cache.GetItemTypeFromCache(CriteriaType.ID, locator.ContainerTypeId);
            if (!actualReferences.ContainsKey(locator.ContainerTypeId)){
              actualReferences.Add(locator.ContainerTypeId, new List<string>{ locator.ContainerId });
            } else {
              actualReferences[locator.ContainerTypeId].Add(locator.ContainerId);
            }
          }

          properties.Add(locator.ContainerPropertyName);
        }

        // The key is passed as a one-element id array, so history is recorded per container item
        // around its own update.
        this.CCO.History.BeforeAction(HistorableActions.UpdateItem, itemType, new[] { locatorsGroup.Key });
        this.UpdateFileContainer(itemType, locatorsGroup.Key, properties, newId);
        this.CCO.History.AfterAction(HistorableActions.UpdateItem, itemType, new[] { locatorsGroup.Key }, null);

        properties.Clear();
      }

      // Each type contributes one get line. For T1 → [A,B] the result is "<AML>\n\t<Item
      // typeId='T1' idlist='A,B' action='get' />", and the closing tag is added next.
      string aml = actualReferences.Aggregate(
        "<AML>",
        (request, container) => string.Format(
          CultureInfo.InvariantCulture,
          "{0}\n\t<Item typeId='{1}' idlist='{2}' action='get' />",
          request,
          container.Key,
          string.Join(",", container.Value)));

      aml += "\n</AML>";

      System.Xml.XmlDocument inputArgument = XML.CreateNewXMLDocument();
      inputArgument.LoadXml(aml);
      System.Xml.XmlDocument emptyDoc = XML.CreateNewXMLDocument();
      // ApplyAML writes its output into emptyDoc, and that document is then given as the input to
      // every after-update call below.
      this.CCO.Utilities.ApplyAML(inputArgument, emptyDoc);

      var action = new FileContainerItemsOnAfterUpdate(this.CCO);
      // There is one after-update call per item type, carrying all container ids recorded for that
      // type.
      foreach (KeyValuePair<string, List<string>> item in actualReferences){
        var args = new OnAfterUpdateEventArgs(item.Key, null, item.Value.ToArray());
        action.Main(emptyDoc, outDom, args);
      }
    }

    /// <summary>
    /// The caller's list is rewritten in place. Properties [a,b] with file X and container C give
    /// "UPDATE &lt;table&gt; \nSET [a] = 'X',\n[b] = 'X' \nWHERE [ID] = 'C'".
    /// </summary>
    private void UpdateFileContainer(ItemTypeInfo itemType, string id, List<string> properties, string fileId){
      // Single quotes are doubled so the id stays inside its quoted SQL literal; a null id formats
      // as an empty string.
      string safeFileId = fileId == null ? null : fileId.Replace("'", "''");
      for (int i = 0; i < properties.Count; i++){
        properties[i] = string.Format(CultureInfo.InvariantCulture, "[{0}] = '{1}'", properties[i], safeFileId);
      }

      this.InnDatabase.ExecuteSQL(string.Format(
        CultureInfo.InvariantCulture,
        "UPDATE {0} \nSET {1} \nWHERE [ID] = '{2}'",
        itemType.TableName(this.InnDatabase),
        string.Join(",\n", properties),
        id));
    }
  }
}
