/*
 * Shared helpers that keep FileContainerLocator records, which tie a File to a container item and
 * property, consistent as items, properties and ItemTypes change. Several methods query the
 * locator table directly with ItemCriteria clauses and parameters, while adds, edits and deletes
 * go through the AML proxies. Files left with no locator are either deleted or attached to the
 * orphaned files system container, and files that gain a container are detached from the orphaned
 * and global ones. Many of the writes run under a temporarily granted identity, File
 * Administrators or Super User, that is revoked in a finally block.
 */
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Xml;
using Aras.Server.Core;
using Aras.Server.Security;

namespace Aras.Server.Core.Files
{
    internal class CommonFileMethods
    {
        internal const string FileContainerLocatorItemTypeName = "FileContainerLocator";
        internal const string FileItemTypeName = "File";

        /// <summary>
        /// Locators pointing at either of these containers are the ones
        /// RemoveFilesFromOrphanedAndGlobalFilesContainers deletes; newly freed files are attached
        /// to OrphanedFilesContainerId.
        /// </summary>
        internal const string GlobalFilesContainerId = "264BF59008574F2FA38AF306AF7889CE";
        internal const string OrphanedFilesContainerId = "7FCC332AE14D4556A9F8F76585CFCE16";

        /// <summary>
        /// SQL subquery giving the distinct File ids that have at least one locator whose container
        /// the current user can discover, meaning GetDiscoverPermissions returns 1 or more. The @$
        /// parameters are not bound here and must be supplied by the command that embeds this
        /// clause. The join to FileContainerItems matches on both container type and container id.
        /// </summary>
        internal const string OnBeforeGetSelectClause = "(SELECT DISTINCT filerecord.ID \n" +
            " FROM   innovator.[FILE] AS filerecord \n" +
            "        INNER JOIN innovator.[FileContainerLocator] locator \n" +
            "                ON filerecord.id = locator.file_id \n" +
            "        LEFT OUTER JOIN innovator.[FileContainerItems] container \n" +
            "                          ON locator.container_type_id = container.itemtype AND locator.container_id = container.id \n" +
            " WHERE  (SELECT p \n" +
            "         FROM   innovator.[GetDiscoverPermissions]('can_discover', container.permission_id, container.created_by_id, container.managed_by_id, container.owned_by_id, container.team_id, @$t_iden_list_2, @$t_ip_addr_3, @$t_cur_user_id_4, @$Crtr, @$Mngr, @$Ownr)) \n" +
            "         >= 1 )";

        /// <summary>
        /// Fixed ItemType ids keyed by name, used where SQL or AML needs the id itself: File as a
        /// property data source and FileContainerItems as the Morphae source.
        /// </summary>
        internal static readonly Dictionary<string, string> SpecialItemTypes =
                new Dictionary<string, string>
                    {
                        {"FileContainerItems", "41EF49EFD2ED4F6EAB04C047681F33AC"},
                        {FileItemTypeName, "8052A558B9084D41B9F11805E464F443"},
                        {FileContainerLocatorItemTypeName, "45F28B3088E74905913152E9BE3B9B12"},
                        {"Located", "5698BACD2A7A45D6AC3FA60EAB3E6566"}
                    };

        /// <summary>
        /// Deletes only those locators of the given files that point at the global or orphaned
        /// container; locators in any other container stay.
        /// </summary>
        internal static void RemoveFilesFromOrphanedAndGlobalFilesContainers(CallContext callContext, IEnumerable<string> fileIds)
        {
            var connection = callContext.DB.InnDatabase;
            var evaluatedFileIds = new ItemCriteria(callContext.ErrorLookup, "file_id", fileIds.ToArray());
            var dataSet = GetInformationAboutFileContainerLocators(connection, new[] {evaluatedFileIds});
            // RowsNumber only presizes the list; the rows still come from walking the data set.
            var locators = new List<string>(dataSet.RowsNumber);
            while (!dataSet.Eof)
            {
                var containerId = (string) dataSet["container_id"];
                if (string.Equals(containerId, GlobalFilesContainerId) ||
                    string.Equals(containerId, OrphanedFilesContainerId))
                {
                    locators.Add((string) dataSet["id"]);
                }
                dataSet.MoveNext();
            }
            // When no such locator exists, nothing is deleted and no identity is granted.
            if (locators.Count > 0)
            {
                var ident = Identity.GetByName("File Administrators");
                // The grant runs before the try, so a failing grant skips both the delete and the
                // revoke; the revoke runs only when the grant returned true.
                var enabled = Aras.Server.Security.Permissions.GrantIdentity(ident);
                try
                {
                    callContext.DeleteItem.DeleteItem(FileContainerLocatorItemTypeName, locators.ToArray());
                }
                finally
                {
                    if (enabled)
                    {
                        Aras.Server.Security.Permissions.RevokeIdentity(ident);
                    }
                }
            }
        }

        internal static IInnovatorDataSet GetInformationAboutFileContainerLocators(IInnovatorDatabase connection, ItemCriteria[] itemCriteria,
            ListDictionary additionalCriteria = null)
        {
            string selectStatement = "SELECT id, file_id, container_id, container_type_id, container_property_name " +
                                     "FROM " + connection.GetTableName(FileContainerLocatorItemTypeName) + " WHERE ";
            var commandParameters = new InnovatorDBCommandParameterCollection();
            var sqlClauses = new List<string>();
            foreach (var criteria in itemCriteria)
            {
                commandParameters.Add(criteria);
                sqlClauses.Add(criteria.SqlClause);
            }
            if (additionalCriteria != null)
            {
                foreach (System.Collections.DictionaryEntry criterion in additionalCriteria)
                {
                    // Each extra key is used both as the column name and, with @ in front, as the
                    // parameter name, and its value is always bound as a string.
                    var actualParameterName = "@" + criterion.Key;
                    sqlClauses.Add(criterion.Key + " = " + actualParameterName);
                    commandParameters.Add(new InnovatorDBCommandParameter(actualParameterName,
                                                                          InnovatorDataType.string_, criterion.Value));
                }
            }
            selectStatement += string.Join(" AND ", sqlClauses);
            return connection.ExecuteSelectCommand(selectStatement, commandParameters);
        }

        /// <summary>
        /// From the given file ids, keeps only those with no locator left anywhere, then either
        /// deletes them or attaches each one to the orphaned files container.
        /// </summary>
        internal static void DeleteFilesOrMoveUnderControlOfOrphanedFilesContainer(CallContext callContext,
                                                                                      ICollection<string> fileIds)
        {
            var connection = callContext.DB.InnDatabase;
            var fileIdsCriteria = new ItemCriteria(callContext.ErrorLookup, "file_id", fileIds.ToArray());
            var commandParameters = new InnovatorDBCommandParameterCollection(fileIdsCriteria);
            string selectStatement = " SELECT DISTINCT file_id " +
                                     " FROM " + connection.GetTableName(FileContainerLocatorItemTypeName) + " WHERE " +
                                     fileIdsCriteria.SqlClause;
            // Starts from every distinct id and strikes off those still found in the locator
            // table: with A, A and B passed in and A still located, only B remains. Distinct
            // matters because List.Remove drops only the first match.
            var freeFilesIds = new List<string>(fileIds.Distinct());
            var dataSet = connection.ExecuteSelectCommand(selectStatement, commandParameters);
            while (!dataSet.Eof)
            {
                var fileId = (string)dataSet["file_id"];
                freeFilesIds.Remove(fileId);
                dataSet.MoveNext();
            }
            if (freeFilesIds.Count == 0)
            {
                return;
            }
            // Deletion happens only when the variable Force.Delete.Orphaned.Files is exactly 1;
            // when it is unset it counts as 0, and the files are kept under the orphaned container
            // instead.
            var forcedMode = string.Equals("1", Utilities.GetVarValue(callContext.Cache,
                                                                      "Force.Delete.Orphaned.Files", "0"));
            if (forcedMode)
            {
                var ident = Identity.GetByName("File Administrators");
                var enabled = Aras.Server.Security.Permissions.GrantIdentity(ident);
                try
                {
                    callContext.DeleteItem.DeleteItem(FileItemTypeName, freeFilesIds.ToArray());
                }
                finally
                {
                    if (enabled)
                    {
                        Aras.Server.Security.Permissions.RevokeIdentity(ident);
                    }
                }
                return;
            }
            // One locator per file, each added through its own call.
            for (int idx = 0; idx <= freeFilesIds.Count - 1; idx++)
            {
                CreateFileContainerLocatorToSystemFileContainer(callContext.Cache, callContext.AddItem,
                    OrphanedFilesContainerId, freeFilesIds[idx]);
            }
        }

        /// <summary>
        /// Adds one locator with doGetItem='0', escaping every value because they are spliced into
        /// the AML. A fault in the add result is raised as InnovatorServerException carrying that
        /// result.
        /// </summary>
        internal static void CreateFileContainerLocator(IAddItemProxy addItem, string containerTypeId, string containerId, string containerPropertyName, string fileId)
        {
            var locDom = XML.CreateNewXMLDocument();
            var locInfo = XML.CreateNewXMLDocument();
            locDom.LoadXml("<Item type='FileContainerLocator' action='add' doGetItem='0'><file_id>" +
                           System.Security.SecurityElement.Escape(fileId) +
                           "</file_id><container_id>" + System.Security.SecurityElement.Escape(containerId) +
                           "</container_id><container_type_id>" + System.Security.SecurityElement.Escape(containerTypeId) +
                           "</container_type_id><container_property_name>" +
                           System.Security.SecurityElement.Escape(containerPropertyName) +
                           "</container_property_name></Item>");

            // enabled starts false and the grant is inside the try, so the finally revokes only
            // after a grant that completed and returned true.
            var enabled = false;
            var ident = Identity.GetByName("File Administrators");
            try
            {
                enabled = Aras.Server.Security.Permissions.GrantIdentity(ident);
                addItem.AddItem(locDom, locInfo);
                if (XML.HasAnyFault(locInfo))
                    throw new InnovatorServerException(locInfo);
            }
            finally
            {
                if (enabled)
                {
                    Aras.Server.Security.Permissions.RevokeIdentity(ident);
                }
            }
        }

        /// <summary>
        /// A system container uses the SystemFileContainer ItemType id as container type and an
        /// empty property name.
        /// </summary>
        internal static void CreateFileContainerLocatorToSystemFileContainer(Cache cache, AddItemProxy addItem, string containerId, string fileId)
        {
            var itemType =
                        cache.GetItemTypeFromCache(CriteriaType.ItemTypeName,
                            "SystemFileContainer");

            CreateFileContainerLocator(addItem, itemType.Id, containerId, "", fileId);
        }

        /// <summary>
        /// Deletes the FileContainerLocator items selected by whereClause, which is put unchanged
        /// into the where attribute; a fault in the result is raised as InnovatorServerException.
        /// </summary>
        internal static void DeleteFileContainerLocator(Delete deleteItem, string whereClause)
        {
            XmlDocument delDom = XML.CreateNewXMLDocument();
            XmlDocument delInfo = XML.CreateNewXMLDocument();

            var enabled = false;
            var ident = Identity.GetByName("File Administrators");
            try
            {
                enabled = Aras.Server.Security.Permissions.GrantIdentity(ident);
                delDom.LoadXml("<Item type=\"FileContainerLocator\" action=\"delete\" where=\"" + whereClause + "\" />");
                deleteItem.DeleteItemInternal(delDom, delInfo);
                if (XML.HasAnyFault(delInfo))
                    throw new InnovatorServerException(delInfo);
            }
            finally
            {
                if (enabled)
                {
                    Aras.Server.Security.Permissions.RevokeIdentity(ident);
                }
            }
        }

        /// <summary>
        /// Removes every locator made by the given container ItemType and property name. Any file
        /// left without locators is then passed to
        /// DeleteFilesOrMoveUnderControlOfOrphanedFilesContainer.
        /// </summary>
        internal static void CheckAndDeleteUnusedFileContainerLocators(CallContext CCO, string sourceId,
                                                                       string propName, IInnovatorDatabase connection)
        {
            var criteria = new ItemCriteria(CCO.ErrorLookup, "container_type_id", new[] { sourceId });
            var parameters = new InnovatorDBCommandParameterCollection(criteria);
            // The property name condition is bound as a plain parameter in the same collection as
            // the container type criterion.
            parameters.Add("@container_property_name", InnovatorDataType.string_, propName);

            var fileIds = new List<string>();
            var containerIds = new List<string>();
            var locatorIds = new List<string>();

            string gatherInformationAboutLocatorsSql =
                " SELECT id, file_id, container_id" +
                " FROM " + connection.GetTableName(FileContainerLocatorItemTypeName) + " WHERE " +
                criteria.SqlClause +
                " AND container_property_name = @container_property_name";

            var locatorsRecords = connection.ExecuteSelectCommand(gatherInformationAboutLocatorsSql, parameters);
            while (!locatorsRecords.Eof)
            {
                fileIds.Add((string) locatorsRecords["file_id"]);
                locatorIds.Add((string) locatorsRecords["id"]);
                containerIds.Add((string) locatorsRecords["container_id"]);
                locatorsRecords.MoveNext();
            }
            // No matching locator means nothing to delete and no file to check.
            if (locatorIds.Count == 0)
            {
                return;
            }
            // The locators are deleted before the second query, so they cannot show up in its
            // subquery.
            CCO.DeleteItem.DeleteItem(FileContainerLocatorItemTypeName, locatorIds.ToArray());

            // Both criteria test a column named id, so each is given its own parameter name to
            // keep the two apart in the shared collection.
            var fileIdCriteria = new ItemCriteria(CCO.ErrorLookup, "id", fileIds.ToArray())
                                     {ParamName = "@file_id"};
            var containerIdCriteria = new ItemCriteria(CCO.ErrorLookup, "id", containerIds.ToArray())
                                     {ParamName = "@container_id"};

            string gatherUnprotectedFileSql =
                " SELECT DISTINCT id" +
                " FROM " + connection.GetTableName(FileItemTypeName) + " WHERE " +
                fileIdCriteria.SqlClause +
                " AND id NOT IN (SELECT file_id FROM " + connection.GetTableName(FileContainerLocatorItemTypeName) +
                " WHERE " + containerIdCriteria.SqlClause + " )";

            // The collection is reused: clearing it drops the first query's container type and
            // property parameters, which the second query does not use.
            parameters.Clear();
            parameters.Add(fileIdCriteria);
            parameters.Add(containerIdCriteria);

            locatorsRecords = connection.ExecuteSelectCommand(gatherUnprotectedFileSql, parameters);
            if (locatorsRecords.Eof)
            {
                return;
            }

            // Rows are copied by index up to RowsNumber, moving the cursor once per row.
            var orphanedFilesIds = new string[locatorsRecords.RowsNumber];
            // have at least one orphaned file
            for (int idx = 0; idx <= locatorsRecords.RowsNumber - 1; idx++)
            {
                orphanedFilesIds[idx] = (string)locatorsRecords["id"];
                locatorsRecords.MoveNext();
            }
            // These files get the same treatment as any other freed file: deleted in forced mode,
            // otherwise attached to the orphaned container. That method checks once more which of
            // them still have a locator.
            DeleteFilesOrMoveUnderControlOfOrphanedFilesContainer(CCO, orphanedFilesIds);
        }

        /// <summary>
        /// Looks for a Property of this ItemType with data_type item whose data source is the File
        /// ItemType; when there is none, the ItemType is taken out of FileContainerItems.
        /// </summary>
        internal static void RemoveItemTypeFromFileContainerItemsIfNeeded(CallContext callContext, string itemTypeId)
        {
            var connection = callContext.DB.InnDatabase;
            string selectStatement =
                " SELECT id " +
                " FROM " + connection.GetTableName("Property") +
                " WHERE data_source = @data_source AND source_id = @source_id " +
                " AND data_type = @data_type";

            var commandParameters = new InnovatorDBCommandParameterCollection();
            commandParameters.Add("@data_source", InnovatorDataType.item_, SpecialItemTypes[FileItemTypeName]);
            commandParameters.Add("@source_id", InnovatorDataType.item_, itemTypeId);
            commandParameters.Add("@data_type", InnovatorDataType.string_, "item");

            var dataSet = connection.ExecuteSelectCommand(selectStatement, commandParameters);
            if (dataSet.Eof)
            {
                // RemoveItemTypeFromFileContainerItems is run directly with null documents and an
                // on-before-delete event naming the ItemType both as its type and as its only id.
                new RemoveItemTypeFromFileContainerItems(callContext).Main(null, null, new OnBeforeDeleteEventArgs(itemTypeId, new List<string> {itemTypeId}));
            }
        }

        /// <summary>
        /// Makes the ItemType a Morphae of FileContainerItems unless it is polymorphic or already
        /// listed. The relationship is added by editing the FileContainerItems ItemType as Super
        /// User, and a fault in that edit throws.
        /// </summary>
        internal static void AddItemTypeToFileContainerItemsIfNeeded(CallContext callContext, Cache cache, ApplyItemProxy applyAml, IInnovatorDatabase connection, string itemTypeId)
        {
            // if it's not a polymorphic item type and ItemTypeId doesn't have morphae relationship in FileContainerItems
            var itemTypeInfo = cache.GetItemTypeFromCache(CriteriaType.Id, itemTypeId);

            if (itemTypeInfo.Implementation_type == ImplementationType.Polymorphic)
            {
                return;
            }

            // An existing Morphae row for this ItemType means it is already part of
            // FileContainerItems, so nothing is added.
            var filecontainerItemsMorphaeIds = GetFileContainerItemsMorphaeIds(callContext, connection, new[] {itemTypeId});
            if (filecontainerItemsMorphaeIds.Length > 0)
            {
                return;
            }

            // add it now
            string editFileContainerItemsAml =
                "<Item type=\"ItemType\" id=\"" + SpecialItemTypes["FileContainerItems"] + "\" action=\"edit\" " +
                "doGetItem=\"0\">" +
                "\t<Relationships>" +
                "\t\t<Item type=\"Morphae\" action=\"add\">" +
                "\t\t\t<source_id>" + SpecialItemTypes["FileContainerItems"] + "</source_id>" +
                "\t\t\t<related_id>" + itemTypeId + "</related_id>" +
                "\t\t</Item>" +
                "\t</Relationships>" +
                "</Item>";
            ApplyAmlAsSuperUser(applyAml, editFileContainerItemsAml);
        }

        /// <summary>
        /// Returns the ids of the Morphae rows linking FileContainerItems to any of the given
        /// ItemTypes, or an empty array when there is none.
        /// </summary>
        internal static string[] GetFileContainerItemsMorphaeIds(CallContext callContext, IInnovatorDatabase connection, string[] relatedItemTypeIds)
        {
            var itemtypesCritera = new ItemCriteria(callContext.ErrorLookup, "related_id", relatedItemTypeIds);
            var statement =" SELECT id " +
                           " FROM " + connection.GetTableName("Morphae") + " WHERE " +
                           "source_id = @source_id AND " + itemtypesCritera.SqlClause;
            var parameters = new InnovatorDBCommandParameterCollection(itemtypesCritera);
            parameters.Add("@source_id", InnovatorDataType.item_, SpecialItemTypes["FileContainerItems"]);

            var records = connection.ExecuteSelectCommand(statement, parameters);
            if (records.Eof)
            {
                return new string[0];
            }
            var morphaeIds = new string[records.RowsNumber];
            for (int idx = 0; idx < records.RowsNumber; idx++)
            {
                morphaeIds[idx] = (string)records["id"];
                records.MoveNext();
            }
            return morphaeIds;
        }

        /// <summary>
        /// Runs the AML through EditItem under Super User and turns any fault in the result into
        /// InnovatorServerException. The grant is outside the try, so the revoke runs only after a
        /// grant that returned true.
        /// </summary>
        internal static void ApplyAmlAsSuperUser(ApplyItemProxy applyItem, string aml)
        {
            var amlDom = XML.CreateNewXMLDocument(aml);
            var amlResult = XML.CreateNewXMLDocument();
            var ident = Identity.GetByName("Super User");
            var enabled = Aras.Server.Security.Permissions.GrantIdentity(ident);
            try
            {
                applyItem.EditItem(amlDom, amlResult);
                if (XML.HasAnyFault(amlResult))
                    throw new InnovatorServerException(amlResult);
            }
            finally
            {
                if (enabled)
                {
                    Aras.Server.Security.Permissions.RevokeIdentity(ident);
                }
            }
        }

        /// <summary>
        /// Maps each locator matched by the criterion to a FileContainerLocatorInfo in data set
        /// order; an empty list means no locator matched.
        /// </summary>
        internal static List<FileContainerLocatorInfo> GetFileContainerLocatorsInfo(CallContext CCO, ItemCriteria criteria)
        {
            var connection = CCO.DB.InnDatabase;
            var dataset = GetInformationAboutFileContainerLocators(connection, new[] { criteria });
            var locators = new List<FileContainerLocatorInfo>();
            while (!dataset.Eof)
            {
                var containerTypeId = (string) dataset["container_type_id"];
                var containerId = (string)dataset["container_id"];
                var containerPropertyName = (string)dataset["container_property_name"];
                var fileId = (string)dataset["file_id"];
                var info = new FileContainerLocatorInfo
                               {
                                    ContainerTypeId = containerTypeId,
                                    ContainerId = containerId,
                                    ContainerPropertyName = containerPropertyName,
                                    FileId = fileId
                               };
                locators.Add(info);
                dataset.MoveNext();
            }
            return locators;
        }
    }
}
