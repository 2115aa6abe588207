/*
 * Caches a History Template's property_history flag and the ids and names of its related History
 * Actions, all read in one joined query. Create fetches the rows and throws ItemNotFoundException
 * when the template is absent. The constructor walks every row, and ActionIDIfRelated later
 * answers whether a given action belongs to this template.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class HistoryTemplateInfo : Aras.IOME.ICacheable
    {
        private string _id;
        private bool _property_history;
        private List<string> _action_ids = new List<string>();
        private List<string> _action_names = new List<string>();

        private HistoryTemplateInfo(IInnovatorDataSet rs)
        {
            _id = Conversions.ToString(rs["t_id", ""]);
            _property_history = Conversions.ToBoolean(rs["t_property_history", false]);
            // The LEFT JOINs give one row per related action. A template with no actions still
            // yields one row with an empty a_id, which the check below skips, leaving both lists
            // empty.
            while ( ! rs.Eof )
            {
                string historyAction = Conversions.ToString(rs["a_id", ""]);
                if (!string.IsNullOrEmpty(historyAction))
                {
                    _action_ids.Add(historyAction);
                    // Names are stored lower-cased with the invariant culture so ActionIDIfRelated
                    // can match enum names regardless of case. The two lists stay aligned by
                    // index.
                    _action_names.Add(Conversions.ToString(rs["a_name", ""]).ToLower(CultureInfo.InvariantCulture));
                }

                rs.MoveNext();
            }
        }
        
        internal bool PropertyHistory
        {
            get
            {
                return _property_history;
            }
        }

        internal static HistoryTemplateInfo Create(string id, CallContext CCO)
        {
            InnovatorDatabase dbcon = CCO.DB.InnDatabase;

            string sqlQuery =
@"
SELECT [ht].[id]               [t_id], 
       [ht].[property_history] [t_property_history], 
       [ha].[id]               [a_id], 
       [ha].[name]             [a_name] 
FROM   " + dbcon.GetTableName("History_Template") + @" AS [ht] 
       LEFT JOIN " + dbcon.GetTableName("History_Template_Action") + @" AS [hta] 
         ON [ht].[id] = [hta].[source_id] 
       LEFT JOIN " + dbcon.GetTableName("History_Action") + @" AS [ha] 
         ON [hta].[related_id] = [ha].[id] 
WHERE  [ht].[id] = @id ";

            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, id);

            InnovatorDataSet rs = dbcon.ExecuteSelectCommand(sqlQuery, parameters);
            if (rs.Eof)
            {
                throw Aras.Server.Core.ItemNotFoundException.Create(CCO.ErrorLookup, new Aras.Server.Core.FailedItemDetails("History Template", CriteriaType.trueId, id));
            }

            return new HistoryTemplateInfo(rs);
        }

        internal string ActionIDIfRelated(HistorableActions action)
        {
            string result = "";
            // For example, a stored name 'add' at index 2 matches any member whose name
            // lower-cases to 'add' and returns _action_ids[2]. No match returns an empty string,
            // and among duplicate names the first one wins.
            int position = _action_names.IndexOf(Enum.GetName(typeof(HistorableActions), action).ToLower(CultureInfo.InvariantCulture));
            if (position > -1)
            {
                result = _action_ids[position];
            }
            return result;
        }

        /// <summary>
        /// Returns the enum name as declared, without the lower-casing used for the lookup.
        /// </summary>
        internal static string ActionName(HistorableActions action)
        {
            return Enum.GetName(typeof(HistorableActions), action);
        }

        public string[] GetGuidsItemDependsOn()
        {
            return new string[] { _id };
        }
    }
}
