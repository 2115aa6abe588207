/*
 * Keeps FileContainerLocator records in step with newly added items whose ItemType has File-type
 * properties. Main takes the ItemType and the new item ids from the after-add event and passes
 * them to AddFileContainerLocators, which reads the file property values of those items straight
 * from the database. For each referenced file it adds a locator linking file, item, ItemType and
 * property unless one already exists. It then asks CommonFileMethods to drop those files' locators
 * in the orphaned and global files containers.
 */
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Xml;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
    internal class FileContainerItemsOnAfterAdd : CCProxy, IInternalMethod
    {
        internal FileContainerItemsOnAfterAdd(CallContext callContext) : base(callContext) { }
        public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var args = (OnAfterAddEventArgs)eventData;

            // The event only carries the ItemType id, so the full ItemType info comes from the
            // cache.
            ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, args.TypeId);
            var itemIdsList = args.IdList.ToArray();

            AddFileContainerLocators(itemTypeInfo, itemIdsList, CCO);
        }

        /// <summary>
        /// An ItemType without File properties makes this return before any query is run.
        /// </summary>
        internal static void AddFileContainerLocators(ItemTypeInfo itemTypeInfo, string[] itemIdsList, CallContext CCO)
        {
            var propsOfTypeFile = itemTypeInfo.GetPropertiesOfTypeFile(CCO);
            var propNames = propsOfTypeFile.Select(prop => prop.Name).ToArray();
            if (!propNames.Any()) // no props of type file
            {
                return;
            }

            var fileIdsList = new List<string>();
            var criteria = new ItemCriteria(CCO.ErrorLookup, "id", itemIdsList);
            var connection = CCO.DB.InnDatabase;
            // One row per item: the id column plus one column per File property. For example,
            // properties doc and img give SELECT id, doc,img FROM the type's table WHERE the id
            // criteria clause.
            string selectStatement = " SELECT id, " + string.Join(",", propNames) +
                                     " FROM " + connection.GetTableName(itemTypeInfo) + " WHERE " + criteria.SqlClause;
            var dataSet = connection.ExecuteSelectCommand(selectStatement, new InnovatorDBCommandParameterCollection(criteria));
            while (!dataSet.Eof)
            {
                foreach (string propName in propNames)
                {
                    string itemId = (string) dataSet["id"];
                    string fileId = (string) dataSet[propName, null];
                    // An item whose property holds no file id is skipped for that property only;
                    // its other File properties are still processed.
                    if(string.IsNullOrEmpty(fileId))
                    {
                        continue;
                    }
                    // Every non-empty file id is collected, whether or not a locator had to be
                    // created, because all of them are passed to the orphaned and global container
                    // cleanup.
                    fileIdsList.Add(fileId);

                    if (!FileContainerLocatorExists(CCO, itemTypeInfo.Id, itemId, propName, fileId))
                    {
                        CommonFileMethods.CreateFileContainerLocator(CCO.AddItem, itemTypeInfo.Id, itemId, propName, fileId);
                    }
                }
                dataSet.MoveNext();
            }
            // When no item references a file, the cleanup query is not run.
            if (fileIdsList.Count == 0)
            {
                return;
            }
            CommonFileMethods.RemoveFilesFromOrphanedAndGlobalFilesContainers(CCO, fileIdsList);
        }

        private static bool FileContainerLocatorExists(CallContext CCO, string containerTypeId, string containerId,
                                                       string containerPropertyName, string fileId)
        {
            // Each criterion gets its own parameter name because all three go into one command,
            // together with the container_property_name condition passed as an extra key.
            var fileIdCriteria = new ItemCriteria(CCO.ErrorLookup, "file_id", new[] { fileId }) { ParamName = "@file_id" };
            var containerIdCriteria = new ItemCriteria(CCO.ErrorLookup, "container_id", new[] { containerId }) { ParamName = "@container_id" };
            var typeIdCriteria = new ItemCriteria(CCO.ErrorLookup, "container_type_id", new[] { containerTypeId }) { ParamName = "@container_type_id" };

            var criterion = new[] { fileIdCriteria, containerIdCriteria, typeIdCriteria };
            var props = new System.Collections.Specialized.ListDictionary();
            props.Add("container_property_name", containerPropertyName);
            var existingRecords = CommonFileMethods.GetInformationAboutFileContainerLocators(CCO.DB.InnDatabase, criterion, props);
            // Any matching row means the locator is already there.
            return !existingRecords.Eof;
        }
    }
}
