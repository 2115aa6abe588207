/*
 * Handles integer properties and serves as the base of the decimal and float property classes. For
 * "like"/"not like" it turns the search text into a SQL LIKE pattern. For the six comparison
 * operators it parses the operand as Int64 in the invariant culture. All other conditions go to
 * PropertyInfo. Definitions are int or int? depending on whether the property is required.
 */
using System;
using Aras.Server.Core.ObjectModel;
using System.Globalization;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using Generic = Aras.Server.Core.ObjectModel.Generic;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class IntegerPropertyInfo : PropertyInfo
    {
        internal IntegerPropertyInfo(IInnovatorDataSet rs) : base(rs)
        {
        }

        protected override object GetDbParamValue(IInnovatorDatabase innovatorDatabase, ICache cache, string condition, string value)
        {
            object dbParamValue = value;
            if (String.Equals(condition, "like", StringComparison.Ordinal)
                || String.Equals(condition, "not like", StringComparison.Ordinal))
            {
                // The current culture's decimal separator is replaced with ".". For example, under
                // a culture using ",", the text "1,5*" becomes "1.5*" before the pattern is
                // escaped.
                value = value.Replace(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, System.Globalization.CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator);

                // Backslashes are doubled first, so the backslash added before "_" is not doubled
                // again. "*" becomes the SQL "%" wildcard, and "_" is escaped to match literally.
                // For example, "a_b*" becomes "a\_b%".
                dbParamValue = value.Replace(@"\", @"\\").Replace(@"*", @"%").Replace(@"_", @"\_");
            }
            else if (String.Equals(condition, "eq", StringComparison.Ordinal)
                || String.Equals(condition, "ne", StringComparison.Ordinal)
                || String.Equals(condition, "lt", StringComparison.Ordinal)
                || String.Equals(condition, "le", StringComparison.Ordinal)
                || String.Equals(condition, "gt", StringComparison.Ordinal)
                || String.Equals(condition, "ge", StringComparison.Ordinal))
            {
                try
                {
                    // Parsed as Int64 even though the definitions use int. "12" becomes 12L, while
                    // "1.5" fails and is wrapped below.
                    dbParamValue = Convert.ToInt64(value, System.Globalization.CultureInfo.InvariantCulture);
                }
                catch (Exception exc)
                {
                    // Parse failures and overflow past Int64 both become a general server fault
                    // naming the value and the property.
                    throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "Value " + value + " for " + this.Name + " is invalid (" + exc.Message + ")");
                }
            }
            else
            {
                dbParamValue = base.GetDbParamValue(innovatorDatabase, cache, condition, value);
            }

            return dbParamValue;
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
                // Required properties get a non-nullable int definition; all others get int? with
                // the nullable flag set.
                ipd = new Generic.PropertyDefinition<int>(propName, false);
            }
            else
            {
                ipd = new Generic.PropertyDefinition<int?>(propName, true);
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

                // The raw column object is handed to SetValue without conversion.
                ipd.SetValue(dbValueIsDBNull ? null : value);
            }
        }
    }
}
