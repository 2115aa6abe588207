/*
 * Answers where-used for a File. It finds the distinct file containers that locate the file and
 * then loads those container items with a permissions check. The response's Result node is filled
 * with one File Item, and under it a relatedItems element with one Item per container. If no
 * container locates the file, an item-not-found error is raised.
 */
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    class FileWhereUsedImplementation : IWhereUsedImplementation
    {
        private readonly Cache _cache;
        private readonly IErrorLookup _errorLookup;
        private readonly XmlProxy _xmlProxy;
        private readonly IVariables _variables;

        public FileWhereUsedImplementation(Cache cache, IErrorLookup errorLookup, XmlProxy xmlproxy, IVariables variables)
        {
            _cache = cache;
            _errorLookup = errorLookup;
            _xmlProxy = xmlproxy;
            _variables = variables;
        }

        public void GetWhereUsed(XmlDocument itemDom, XmlDocument responseDom, InnovatorDatabase connection)
        {
            var itemElem = _xmlProxy.GetNotNullRequestItem(itemDom);
            var id = _xmlProxy.GetNotEmptyId(itemElem);
            var typeFile = _cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, "File");
            var fileName = string.Empty;
            InnovatorDataSet whereUsedData = null;
            InnovatorDBCommandParameterCollection commandParams = new InnovatorDBCommandParameterCollection();

            // get fileContainers
            string sql = "SELECT DISTINCT fcl.container_id, f.keyed_name FROM " + connection.GetTableName("FileContainerLocator") + " AS fcl INNER JOIN " + connection.GetTableName("File") + " AS f ON fcl.file_id = f.id WHERE file_id = @file_id";
            commandParams.Add("@file_id", InnovatorDataType.item_, id);
            whereUsedData = connection.ExecuteSelectCommand(sql, commandParams);

            // A file with no locator row is reported as not found, even if the File row itself
            // exists.
            if (whereUsedData.Eof)
                throw ItemNotFoundException.Create(_errorLookup, new FailedItemDetails("File", CriteriaType.ItemTypeId, id));

            // Column 1 is keyed_name from the first row; the loop below then reads column 0 from
            // every row, starting with that same first row.
            fileName = Conversions.ToString(whereUsedData[1]);

            var containerIds = new List<string>();
            while (!whereUsedData.Eof)
            {
                var containerId = Conversions.ToString(whereUsedData[0]);
                containerIds.Add(containerId);
                whereUsedData.MoveNext();
            }

            // get file container related items
            List<string> requiredPropertiesToSelect = new List<string>(StructureBrowser.RequiredPropertiesToSelect);
            // itemtype is selected as well because FileContainerItems rows belong to different
            // item types, and each node needs its type's name and icon.
            requiredPropertiesToSelect.Add("itemtype");

            var fileContainerType = _cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, "FileContainerItems");
            var items = DB.GetItemInfoFromDatabaseWithPermissionsCheck(connection, _cache, _variables, _errorLookup, fileContainerType, requiredPropertiesToSelect, new ItemCriteria(_errorLookup, "id", containerIds));

            CCProxy.MakeBordersInternal(responseDom);
            // Matches Envelope and Body in either the SOAP envelope namespace or no namespace,
            // then takes their Result child.
            var resultNode = responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");

            // add file name as item to result
            XmlElement createdFileNode = responseDom.CreateElement("Item");
            createdFileNode.SetAttribute("type", "File");
            createdFileNode.SetAttribute("id", id);
            createdFileNode.SetAttribute("icon", typeFile.Open_icon);
            createdFileNode.SetAttribute("loaded", "1");
            // The File node always gets fixed revision "A.1"; for example, a file keyed as
            // report.pdf is shown as "File - report.pdf - A.1".
            createdFileNode.SetAttribute("keyed_name", string.Format(CultureInfo.InvariantCulture, "{0} - {1} - {2}.{3}", typeFile.Name, fileName, "A", "1"));
            // resultNode now points at the File node, so relatedItems below is nested inside it
            // rather than placed beside it.
            resultNode = resultNode.AppendChild(createdFileNode);

            // add file container related items to result
            if (!items.Eof)
            {
                createdFileNode = responseDom.CreateElement("relatedItems");
                resultNode = resultNode.AppendChild(createdFileNode);

                while (!items.Eof)
                {
                    // The itemtype column holds a type id, which is resolved through the cache to
                    // get the name and icon for this row.
                    ItemTypeInfo curItemTypeInfo = _cache.GetItemTypeFromCache(CriteriaType.ItemTypeId, Conversions.ToString(items["itemtype"]));
                    createdFileNode = responseDom.CreateElement("Item");
                    createdFileNode.SetAttribute("type", curItemTypeInfo.Name);
                    createdFileNode.SetAttribute("id", Conversions.ToString(items["id"]));
                    createdFileNode.SetAttribute("icon", curItemTypeInfo.Open_icon);
                    createdFileNode.SetAttribute("keyed_name", string.Format(CultureInfo.InvariantCulture, "{0} - {1} - {2}.{3}", curItemTypeInfo.Name, Conversions.ToString(items["keyed_name"]), Conversions.ToString(items["major_rev"]), Conversions.ToString(items["generation"])));
                    resultNode.AppendChild(createdFileNode);
                    items.MoveNext();
                }
            }
        }
    }
}
