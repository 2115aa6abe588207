/*
 * Turns rows of an InnovatorDataSet into ItemObjects for one item type. The constructor builds
 * property definitions once from the selected columns, keeping the first definition for each name
 * compared without case. ReadRow then creates a fresh ItemObject from those shared definitions for
 * each row and stamps the type, type id and row id attributes. Each returnable column's property
 * then copies its value in. Both passes add SelectSubList to the options for columns with a
 * sub-select list, so definitions and values are built with the same options.
 */
using Aras.Server.Core;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders
{
    internal class InnovatorDataSetReader
    {
        CallContext _cco;
        ItemTypeInfo _itemType;
        DataSetReaderOptions _options;
        List<GetItemProxy.SelectedColumnInfo> _allColumnsInfo;
        List<IPropertyDefinition> _property_definitions;

        public InnovatorDataSetReader(CallContext CCO, ItemTypeInfo itemType, List<GetItemProxy.SelectedColumnInfo> allColumnsInfo, DataSetReaderOptions options)
        {
            this._cco = CCO;
            this._itemType = itemType;
            this._options = options;
            this._allColumnsInfo = allColumnsInfo;

            this._property_definitions = new List<IPropertyDefinition>();

            foreach (GetItemProxy.SelectedColumnInfo currentColumnInfo in this._allColumnsInfo)
            {
                // Columns with a sub-select list also get the SelectSubList option.
                IPropertyDefinition current_definition = currentColumnInfo.Prop.GetPropertyDefinition(_cco, _options | (String.IsNullOrEmpty(currentColumnInfo.SubSelectList) ? 0 : DataSetReaderOptions.SelectSubList));
                // ItemObject compares names with case, but duplicates here are filtered without
                // case, so "Name" and "name" yield one definition; an exact duplicate would
                // otherwise make DefineProperty throw PropertyAlreadyExistsException.
                if (!_property_definitions.Any((definition) => String.Equals(current_definition.Name, definition.Name, StringComparison.OrdinalIgnoreCase)))
                {
                    this._property_definitions.Add(current_definition);
                }
            }
        }

        public ItemObject ReadRow(InnovatorDataSet rs)
        {
            if (rs == null)
            {
                throw new ArgumentNullException("rs");
            }

            // Definitions are shared across rows, but each call creates new, unknown properties,
            // so rows never share values.
            ItemObject newItem = new ItemObject(this._property_definitions);

            newItem.Attributes["type"] = this._itemType.Name;
            newItem.Attributes["typeId"] = this._itemType.Id;
            // The id comes from the row's id column, converted to a string.
            newItem.Attributes["id"] = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["id", String.Empty]);

            foreach (GetItemProxy.SelectedColumnInfo currentColumn in this._allColumnsInfo)
            {
                // Columns marked not for return still got definitions above but get no value here,
                // so their properties stay unknown and serialization omits them.
                if (!currentColumn.IsNotForReturn)
                {
                    String xmlName = currentColumn.Prop.GetPropertyNameForItemObject();

                    currentColumn.Prop.PropertyValueToItemObject(
                        newItem,
                        this._cco,
                        this._options | (String.IsNullOrEmpty(currentColumn.SubSelectList) ? 0 : DataSetReaderOptions.SelectSubList),
                        currentColumn,
                        rs,
                        this._itemType,
                        xmlName
                        );
                }
            }

            return newItem;
        }
    }
}
