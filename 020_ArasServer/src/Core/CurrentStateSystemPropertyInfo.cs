/*
 * Adds the name of the current life cycle state to the output for the current-state system
 * property. After the base class writes the raw value, the stored state id is resolved through the
 * cache, and a "name" attribute is added when the state is found. The XML path and the item-object
 * path follow the same steps. It also replaces the permission discovery SQL with a fixed
 * expression.
 */
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using System;
using System.Xml;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class CurrentStateSystemPropertyInfo : ItemPropertyInfo
    {
        internal CurrentStateSystemPropertyInfo(IInnovatorDataSet rs) : base(rs) { }

        internal override void RowToXmlSetValue(CallContext cco, ItemTypeInfo itemType, XmlElement itemNd, IInnovatorDataSet rs, string columnAlias)
        {
            // The base call must run first so the value is written before the extra attribute is
            // added.
            base.RowToXmlSetValue(cco, itemType, itemNd, rs, columnAlias);

            // A null node means there is nothing to annotate. This return comes after the base
            // call, so the base still gets the null node.
            if (itemNd == null)
            {
                return;
            }

            string valueFromDb = GetValueFromRecordSet(cco.Cache, rs, columnAlias);//currentStateItemID
            // When no state is cached for this id, the result is null and no name attribute is
            // written.
            LCSInfo currentState = cco.Cache.GetLCSFromCache_New(valueFromDb);

            if (currentState != null)
            {
                itemNd.SetAttribute("name", currentState.Name);
            }
        }

        internal override void PropertyValueToItemObject(ItemObject itemObj, CallContext cco, DataSetReaderOptions options, GetItemProxy.SelectedColumnInfo columnInfo, InnovatorDataSet rs, ItemTypeInfo itemType, string prop_name)
        {
            base.PropertyValueToItemObject(itemObj, cco, options, columnInfo, rs, itemType, prop_name);
            // The value is read by the property's Name, while the attribute is attached to the
            // property named prop_name.
            string valueFromDb = GetValueFromRecordSet(cco.Cache, rs, Name);//currentStateItemID
            LCSInfo currentState = cco.Cache.GetLCSFromCache_New(valueFromDb);
            if (currentState != null)
            {
                itemObj.Property(prop_name).Attributes.Add("name", currentState.Name);
            }
        }

        /// <summary>
        /// Returns the literal SQL text "9" instead of the base class clause, whatever arguments
        /// are passed.
        /// </summary>
        internal override string GetDiscoverPermissionsSqlClause(ICache cache, IInnovatorDatabase innovatorDatabase, QueryDataInfo queryDataInfo, string dataSourceTableAlias)
        {
            return "9";
        }
    }
}
