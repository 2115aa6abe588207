/*
 * Handles decimal properties on top of the integer handling. Comparison operands are parsed as
 * decimal in the invariant culture, so fractional values are accepted. "like" and other conditions
 * still go through IntegerPropertyInfo. Values read back are formatted with the invariant number
 * format, and definitions use decimal or decimal?.
 */
using System;
using Aras.Server.Core.ObjectModel;
using System.Globalization;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using Generic = Aras.Server.Core.ObjectModel.Generic;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class DecimalPropertyInfo : IntegerPropertyInfo
    {
        internal DecimalPropertyInfo(IInnovatorDataSet rs) : base(rs)
        {
        }

        /// <summary>
        /// The base is IntegerPropertyInfo, so "like"/"not like" still get its separator swap and
        /// wildcard escaping. Only the six comparison operators are overridden, which keeps a value
        /// such as "2.5" from reaching the Int64 parse.
        /// </summary>
        protected override object GetDbParamValue(IInnovatorDatabase innovatorDatabase, ICache cache, string condition, string value)
        {
            object dbParamValue = value;
            if (String.Equals(condition, "eq", StringComparison.Ordinal)
                || String.Equals(condition, "ne", StringComparison.Ordinal)
                || String.Equals(condition, "lt", StringComparison.Ordinal)
                || String.Equals(condition, "le", StringComparison.Ordinal)
                || String.Equals(condition, "gt", StringComparison.Ordinal)
                || String.Equals(condition, "ge", StringComparison.Ordinal))
            {
                try
                {
                    // Invariant culture means "." is the decimal separator whatever the server's
                    // culture is; "2.5" becomes 2.5m.
                    dbParamValue = Convert.ToDecimal(value, System.Globalization.CultureInfo.InvariantCulture);
                }
                catch (Exception exc)
                {
                    // Any parse failure, such as "abc", is rethrown as a general server fault that
                    // names the value, the property and the original message.
                    throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "Value " + value + " for " + this.Name + " is invalid (" + exc.Message + ")");
                }
            }
            else
            {
                dbParamValue = base.GetDbParamValue(innovatorDatabase, cache, condition, value);
            }
            return dbParamValue;
        }

        internal override string GetValueFromRecordSet(ICache cache, IInnovatorDataSet rs, string columnAlias)
        {
            string value = base.GetValueFromRecordSet(cache, rs, columnAlias);
            if (value != null)
            {
                // The stored text is parsed and written back in the invariant format, so the
                // returned string always uses "." as its separator.
                decimal val = Aras.VisualBasic.CompilerServices.Conversions.ToDecimal(value);
                value = val.ToString(CultureInfo.InvariantCulture.NumberFormat);
            }
            return value;
        }


        internal override string GetPropertyNameForItemObject()
        {
            return this.Name;
        }

        internal override IPropertyDefinition GetPropertyDefinition(CallContext cco, DataSetReaderOptions options)
        {
            IPropertyDefinition ipd = null;
            string propName = this.GetPropertyNameForItemObject();

            // Required properties get a non-nullable decimal definition; all others get decimal?
            // with the nullable flag set.
            if (this.Is_required)
            {
                ipd = new Generic.PropertyDefinition<decimal>(propName, false);
            }
            else
            {
                ipd = new Generic.PropertyDefinition<decimal?>(propName, true);
            }

            return ipd;
        }

        internal override void PropertyValueToItemObject(ItemObject itemObj, CallContext cco, DataSetReaderOptions options, GetItemProxy.SelectedColumnInfo columnInfo, InnovatorDataSet rs, ItemTypeInfo itemType, string prop_name)
        {
            object value = rs[this.GetColumnAlias(prop_name), null];
            bool dbValueIsDBNull = value == null;
            // With SelectIsEmpty set and a null column, the property is left untouched; otherwise
            // a null column stores null.
            if (!options.HasFlag(DataSetReaderOptions.SelectIsEmpty) || !dbValueIsDBNull)
            {
                IProperty ipd = itemObj.Property(prop_name);

                // The column object is passed to SetValue as is; no decimal conversion happens
                // here.
                ipd.SetValue(dbValueIsDBNull ? null : value);
            }
        }
    }
}
