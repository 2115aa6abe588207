/*
 * Handles date properties, converting search values from the session's local time zone before they
 * reach SQL. "between" and "not between" are built as full SQL text with literal dates. Comparison
 * and "in"/"not in" operands are converted in GetDbParamValue. "like" matches against a
 * 19-character ISO text form of the column. Values read back through GetValueFromRecordSet are
 * rendered in the local time zone. Item objects receive the raw column value tagged with the time
 * zone name.
 */
using Aras.I18NUtils;
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Generic;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using System;
using System.Data.SqlTypes;
using System.Globalization;
using System.Text.RegularExpressions;
using Generic = Aras.Server.Core.ObjectModel.Generic;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class DatePropertyInfo : PropertyInfo
    {
        internal DatePropertyInfo(IInnovatorDataSet rs) : base(rs)
        {
        }


        protected internal override string ConvertCriteriaToSqlClause(ICache cache, IInnovatorDatabase innovatorDatabase, IUtilities utilities, string tableName, string condition, string value, string languageCode, InnovatorDBCommandParameterCollection dbCmdParams)
        {
            string sqlClause = null;

            // The two dates are inlined as SQL literals and nothing is added to dbCmdParams. The
            // condition text itself is written verbatim between the column and the first date.
            if (String.Equals(condition, "between", StringComparison.OrdinalIgnoreCase) || String.Equals(condition, "not between", StringComparison.OrdinalIgnoreCase))
            {
                //cut values here
                string beginDate = Regex.Match(value, "(.*) *and").Groups[1].ToString().Trim();
                // The first regex is greedy and takes everything before the last "and", while this
                // one takes everything after the first "and". For "X and Y", Trim leaves begin "X"
                // and end "Y". A value with no "and" yields empty strings, which are then handed
                // to ParseFromLocal.
                string endDate = Regex.Match(value, "and *(.*)").Groups[1].ToString().Trim();
                sqlClause = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2} AND {3}",
                    GetPropertyName(innovatorDatabase, tableName, condition, languageCode),
                    condition,
                    innovatorDatabase.ConvertDotNetDateToSqlDate(DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(cache), beginDate)),
                    innovatorDatabase.ConvertDotNetDateToSqlDate(DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(cache), endDate))
                    );
            }
            else
            {
                // Every condition other than the two "between" forms is handled by the base class.
                sqlClause = base.ConvertCriteriaToSqlClause(cache, innovatorDatabase, utilities, tableName, condition, value, languageCode, dbCmdParams);
            }
            return sqlClause;
        }

        protected override object GetDbParamValue(IInnovatorDatabase innovatorDatabase, ICache cache, string condition, string value)
        {
            object dbParamValue = null;
            if (String.Equals(condition, "eq", StringComparison.Ordinal)
                || String.Equals(condition, "ne", StringComparison.Ordinal)
                || String.Equals(condition, "lt", StringComparison.Ordinal)
                || String.Equals(condition, "le", StringComparison.Ordinal)
                || String.Equals(condition, "gt", StringComparison.Ordinal)
                || String.Equals(condition, "ge", StringComparison.Ordinal))
            {
                // Unlike the "in" branch, this produces the converted DateTime's text through
                // Conversions.ToString instead of ConvertDotNetDateToSqlDate. It also has no
                // try/catch, so parse errors propagate unwrapped.
                dbParamValue = Aras.VisualBasic.CompilerServices.Conversions.ToString(DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(cache), value));
            }
            else if (String.Equals(condition, "in", StringComparison.Ordinal)
                || String.Equals(condition, "not in", StringComparison.Ordinal))
            {
                // Items are not trimmed, so each piece between commas, spaces included, goes to
                // ParseFromLocal as is. A failing piece is reported by name together with the
                // property name.
                string[] dbParamValues = value.Split(Aras.VisualBasic.CompilerServices.Conversions.ToChar(","));
                for (int i = 0; i < dbParamValues.Length; i++)
                {
                    string dbParamVal = dbParamValues[i];
                    try
                    {
                        dbParamValues[i] = innovatorDatabase.ConvertDotNetDateToSqlDate(DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(cache), dbParamVal));
                    }
                    catch (Exception exc)
                    {
                        throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "Value " + dbParamVal + " for " + this.Name + " is invalid (" + exc.Message + ")");
                    }
                }
                // The converted dates are rejoined with commas into a single string, not returned
                // as separate parameters.
                dbParamValue = string.Join(",", dbParamValues);
            }
            else
            {
                dbParamValue = base.GetDbParamValue(innovatorDatabase, cache, condition, value);
            }
            return dbParamValue;
        }

        protected override string GetPropertyName(IInnovatorDatabase innovatorDatabase, string tableName, string condition, string languageCode)
        {
            if (String.Equals(condition, "like", StringComparison.Ordinal)
                || String.Equals(condition, "not like", StringComparison.Ordinal))
            {
                // SQL Server style 126 is ISO 8601 (yyyy-mm-ddThh:mi:ss...). varchar(19) cuts it
                // after the seconds, so "like" patterns must match that text, such as a "T"
                // between the date and the time.
                return "convert(varchar(19)," + tableName + "." + this.Name + ",126)";
            }
            else
            {
                return base.GetPropertyName(innovatorDatabase, tableName, condition, languageCode);
            }
        }

        internal override string GetValueFromRecordSet(ICache cache, IInnovatorDataSet rs, string columnAlias)
        {
            string value = base.GetValueFromRecordSet(cache, rs, columnAlias);
            if (value != null)
            {
                // The stored value is parsed as a date and rendered in the session's time zone. A
                // null from the base class stays null.
                value = DateTimeConverter.ToLocalString(I18nSessionContext.Current.GetTimeZone(cache), Aras.VisualBasic.CompilerServices.Conversions.ToDate(value));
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
                // A required property gets a non-nullable DateTime definition; all others get
                // DateTime? with the nullable flag set.
                ipd = new Generic.PropertyDefinition<DateTime>(propName, false);
            }
            else
            {
                ipd = new Generic.PropertyDefinition<DateTime?>(propName, true);
            }

            return ipd;
        }

        internal override void PropertyValueToItemObject(ItemObject itemObj, CallContext cco, DataSetReaderOptions options, GetItemProxy.SelectedColumnInfo columnInfo, InnovatorDataSet rs, ItemTypeInfo itemType, string prop_name)
        {
            object value = rs[this.GetColumnAlias(prop_name), null];
            bool dbValueIsDBNull = value == null;
            // With SelectIsEmpty set and a null column, the property is skipped entirely,
            // including the tz_name attribute.
            if (!options.HasFlag(DataSetReaderOptions.SelectIsEmpty) || !dbValueIsDBNull)
            {
                // The time zone here comes from the call context, while the other methods take it
                // from the cache.
                string tz = I18nSessionContext.Current.GetTimeZone(cco);

                IProperty ipd = itemObj.Property(prop_name);

                // The raw column value is stored without time zone conversion. The tz_name
                // attribute set next records which zone the session uses.
                ipd.SetValue(dbValueIsDBNull ? null : value);
                ipd.Attributes["tz_name"] = tz;
            }
        }
    }
}
