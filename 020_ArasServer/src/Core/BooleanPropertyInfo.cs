/*
 * Maps a boolean property between its database column and item objects. In SQL conditions the
 * column is wrapped in the function named by sqlNull(), with '0' as the fallback argument. The
 * property definition is bool when the property is required and bool? otherwise. When an item
 * object is filled, the column value is stored as true only when its text is "1".
 */
using Aras.IOM;
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using System;
using Generic = Aras.Server.Core.ObjectModel.Generic;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class BooleanPropertyInfo : PropertyInfo
    {
        internal BooleanPropertyInfo(IInnovatorDataSet rs) : base(rs)
        {
        }


        protected override string GetPropertyName(IInnovatorDatabase innovatorDatabase, string tableName, string condition, string languageCode)
        {
            // For tableName "t" and Name "flag" this returns "<sqlNull()>(t.flag, '0') " with a
            // trailing space, so a database NULL is compared as '0'.
            return innovatorDatabase.sqlNull() + "(" + tableName + "." + this.Name + ", '0') ";
        }


        internal override IPropertyDefinition GetPropertyDefinition(CallContext cco, DataSetReaderOptions options)
        {
            IPropertyDefinition ipd = null;
            string propName = this.GetPropertyNameForItemObject();

            // This choice decides which cast PropertyValueToItemObject uses below: Property<bool>
            // for required properties and Property<bool?> for the rest.
            if (this.Is_required)
            {
                ipd = new Generic.PropertyDefinition<bool>(propName, false);
            }
            else
            {
                ipd = new Generic.PropertyDefinition<bool?>(propName, true);
            }

            return ipd;
        }

        internal override string GetPropertyNameForItemObject()
        {
            return this.Name;
        }

        internal override void PropertyValueToItemObject(ItemObject itemObj, CallContext cco, DataSetReaderOptions options, GetItemProxy.SelectedColumnInfo columnInfo, InnovatorDataSet rs, ItemTypeInfo itemType, string prop_name)
        {
            object columnValue = rs[this.GetColumnAlias(prop_name), null];
            bool columnValueIsDBNull = columnValue == null;

            IProperty ipd = itemObj.Property(prop_name);
            // Computed before the nullable check, so every column text other than "1" (any case)
            // gives false.
            bool newVal = string.Equals(Aras.VisualBasic.CompilerServices.Conversions.ToString(columnValue), "1", System.StringComparison.OrdinalIgnoreCase);

            if (ipd.IsNullable)
            {
                // With SelectIsEmpty set and a null column, the property is left untouched.
                // Otherwise a null column stores null rather than false.
                if ((!options.HasFlag(DataSetReaderOptions.SelectIsEmpty) || !columnValueIsDBNull))
                {
                    var property = (Generic.Property<bool?>)(ipd);
                    property.Value = (columnValueIsDBNull ? null : (bool?)newVal);
                }
            }
            else
            {
                // A required property has no null state, so a null or non-"1" column stores false.
                var property = (Generic.Property<bool>)(ipd);
                property.Value = newVal;
            }
        }

    }
}
