/*
 * Handles float properties on top of the integer handling. Comparison operands are parsed as
 * double in the invariant culture. "like" and other conditions still go through
 * IntegerPropertyInfo. Values read back are written in round-trip format, and definitions use
 * double or double?.
 */
using System;
using Aras.Server.Core.ObjectModel;
using System.Globalization;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using Generic = Aras.Server.Core.ObjectModel.Generic;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class FloatPropertyInfo : IntegerPropertyInfo
    {
        internal FloatPropertyInfo(IInnovatorDataSet rs) : base(rs)
        {
        }

        /// <summary>
        /// Only the six comparison operators are overridden here. "like"/"not like" fall through to
        /// IntegerPropertyInfo, which swaps the decimal separator and turns "*" into "%".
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
                    // Invariant culture fixes "." as the decimal separator, so "0.25" becomes 0.25
                    // on any server culture.
                    dbParamValue = Convert.ToDouble(value, System.Globalization.CultureInfo.InvariantCulture);
                }
                catch (Exception exc)
                {
                    // A value that does not parse, such as "abc", becomes a general server fault
                    // that names the value, the property and the original message.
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
                double val = Aras.VisualBasic.CompilerServices.Conversions.ToDouble(value);
                // "R" writes a string that parses back to the same double. For example, 0.1 gives
                // "0.1" rather than a longer or rounded form, always with "." as the separator.
                value = val.ToString("R", CultureInfo.InvariantCulture.NumberFormat);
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

            if (this.Is_required)
            {
                // Required properties get a non-nullable double definition; all others get double?
                // with the nullable flag set.
                ipd = new Generic.PropertyDefinition<double>(propName, false);
            }
            else
            {
                ipd = new Generic.PropertyDefinition<double?>(propName, true);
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

                // The column object goes to SetValue unconverted; only GetValueFromRecordSet
                // formats the value as text.
                ipd.SetValue(dbValueIsDBNull ? null : value);
            }
        }
    }
}
