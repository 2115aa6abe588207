/*
 * Adds a keyed_name to the data-source value of Property items, so the referenced list, sequence
 * or foreign item is shown by name as well as by id. The two overrides run the same steps, one for
 * XML output and one for item objects. First the base class writes the value. Then empty values,
 * one fixed constant and any item type other than "Property" are skipped. The data_type column of
 * the same row decides which cache lookup turns the id into a name, and the attribute is set only
 * when a non-empty name is found.
 */
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Xml;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class DataSourceSystemPropertyInfo : ItemPropertyInfo
    {
        internal DataSourceSystemPropertyInfo(IInnovatorDataSet rs) : base(rs) { }

        internal override void RowToXmlSetValue(CallContext cco, ItemTypeInfo itemType, XmlElement resultNd, IInnovatorDataSet rs, string columnAlias)
        {
            // Runs the base first so the raw id is in place before keyed_name is added next to it.
            base.RowToXmlSetValue(cco, itemType, resultNd, rs, columnAlias);

            if (resultNd == null)
            {
                return;
            }

            string valueFromDb = GetValueFromRecordSet(cco.Cache, rs, columnAlias);
            // Stops when the stored value is empty or equals this fixed constant, so no lookup is
            // attempted for it.
            if (string.IsNullOrEmpty(valueFromDb) || valueFromDb == "00000000000000000000000000000000")
            {
                return;
            }

            // Ordinal and case-sensitive, so only the exact item type name "Property" continues.
            if (!string.Equals("Property", itemType.Name, StringComparison.Ordinal))
            {
                return;
            }

            // Reads data_type from the same row, which requires the query to have selected that
            // column.
            string propertyType = Conversions.ToString(rs["data_type"]);

            string propertyValue = null;
            // The four list-like types all resolve through the list cache by id. For example,
            // data_type "mv_list" with a valid id yields the list's KeyedName.
            if (string.Equals("list", propertyType, StringComparison.Ordinal) ||
                string.Equals("color list", propertyType, StringComparison.Ordinal) ||
                string.Equals("filter list", propertyType, StringComparison.Ordinal) ||
                string.Equals("mv_list", propertyType, StringComparison.Ordinal))
            {
                ListInfo list = cco.Cache.GetListFromCache(valueFromDb, CriteriaType.ID);
                if (list != null)
                {
                    propertyValue = list.KeyedName;
                }
            }
            else if (string.Equals("sequence", propertyType, StringComparison.Ordinal))
            {
                // Resolves a sequence-typed data source by id through the cache.
                SequenceInfo sequence = cco.Cache.GetSequenceInfoFromCache(valueFromDb);
                propertyValue = sequence.KeyedName;
            }
            else if (string.Equals("foreign", propertyType, StringComparison.Ordinal)
              )
            {

                // For "foreign", the referenced item is fetched into a new document by type name
                // and id, and keyed_name is read only if the response has no fault.
                XmlDocument foreignDom = XML.CreateNewXMLDocument();
                // Passes itemType.Name, which the check above has already pinned to "Property".
                cco.Cache.GetSingleItemInternal(itemType.Name, valueFromDb, foreignDom);

                if (!XML.HasAnyFault(foreignDom))
                {
                    XmlElement foreignItem = cco.XML.GetNotNullResponseItem(foreignDom);
                    if (foreignItem != null)
                    {
                        propertyValue = cco.XML.GetItemProperty(foreignItem, "keyed_name");
                    }
                }
            }

            // Any other data_type, or a failed lookup, leaves propertyValue null, so no attribute
            // is set.
            if (!string.IsNullOrEmpty(propertyValue))
            {
                resultNd.SetAttribute("keyed_name", propertyValue);
            }
        }

        internal override void PropertyValueToItemObject(ItemObject itemObj, CallContext cco, DataSetReaderOptions options, GetItemProxy.SelectedColumnInfo columnInfo, InnovatorDataSet rs, ItemTypeInfo itemType, string columnAlias)
        {
            base.PropertyValueToItemObject(itemObj, cco, options, columnInfo, rs, itemType, columnAlias);

            // Stops when the base could not set a known value for this property, before any
            // lookups are made.
            if (itemObj.Property(columnAlias).IsUnknown)
            {
                return;
            }

            string valueFromDb = GetValueFromRecordSet(cco.Cache, rs, columnAlias);
            if (string.IsNullOrEmpty(valueFromDb) || valueFromDb == "00000000000000000000000000000000")
            {
                return;
            }


            if (!string.Equals("Property", itemType.Name, StringComparison.Ordinal))
            {
                return;
            }

            string propertyType = Conversions.ToString(rs["data_type"]);

            string propertyValue = null;
            if (string.Equals("list", propertyType, StringComparison.Ordinal) ||
                string.Equals("color list", propertyType, StringComparison.Ordinal) ||
                string.Equals("filter list", propertyType, StringComparison.Ordinal) ||
                string.Equals("mv_list", propertyType, StringComparison.Ordinal))
            {
                ListInfo list = cco.Cache.GetListFromCache(valueFromDb, CriteriaType.ID);
                if (list != null)
                {
                    propertyValue = list.KeyedName;
                }
            }
            else if (string.Equals("sequence", propertyType, StringComparison.Ordinal))
            {
                SequenceInfo sequence = cco.Cache.GetSequenceInfoFromCache(valueFromDb);
                propertyValue = sequence.KeyedName;
            }
            else if (string.Equals("foreign", propertyType, StringComparison.Ordinal)
              )
            {

                XmlDocument foreignDom = XML.CreateNewXMLDocument();
                cco.Cache.GetSingleItemInternal(itemType.Name, valueFromDb, foreignDom);

                if (!XML.HasAnyFault(foreignDom))
                {
                    XmlElement foreignItem = cco.XML.GetNotNullResponseItem(foreignDom);
                    if (foreignItem != null)
                    {
                        propertyValue = cco.XML.GetItemProperty(foreignItem, "keyed_name");
                    }
                }
            }
            if (!string.IsNullOrEmpty(propertyValue))
            {
                // Uses the indexer, so an existing keyed_name attribute is overwritten rather than
                // added a second time.
                itemObj.Property(columnAlias).Attributes["keyed_name"] = propertyValue;
            }
        }

    }
}
