/*
 * Looks up one workflow map by id or name and gives access to its cached activity templates.
 * Create builds a single query against the workflow map table and throws ItemNotFoundException
 * when no row matches. The object keeps only the id. Activity lookups go through the cache using
 * that id.
 */
using System;
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class WorkflowMapInfo : ICacheable
    {
        #region Constructors

        private WorkflowMapInfo(IInnovatorDataSet rs)
        {
            _id = Conversions.ToString(rs["id", ""]);
        }

        #endregion

        #region Properties

        internal string Id { get { return _id; } }

        #endregion

        #region Methods

        internal static WorkflowMapInfo Create(CallContext cco, CriteriaType criteriaTypeVar, string criteria)
        {
            InnovatorDatabase connection = cco.DB.InnDatabase;

            string sql =
                "SELECT id, \r\n" +
                "       name, \r\n" +
                "       keyed_name \r\n" +
                "FROM   " + connection.GetTableName("WORKFLOW_MAP") + "\r\n";

            string criteriaSql = "";
            InnovatorDBCommandParameterCollection commandParameters = new InnovatorDBCommandParameterCollection();
            // Adds a bound WHERE clause for ID or Name. Any other criteria type adds no WHERE
            // clause, so the first row the query returns is used.
            switch (criteriaTypeVar)
            {
                case CriteriaType.ID:
                    criteriaSql = " WHERE id = @id";
                    commandParameters.Add("@id", InnovatorDataType.item_, criteria);
                    break;

                case CriteriaType.Name:
                    criteriaSql = " WHERE name = @name";
                    commandParameters.Add("@name", InnovatorDataType.string_, criteria);
                    break;
            }
            sql += criteriaSql;

            WorkflowMapInfo info = null;

            var rs = connection.ExecuteSelectCommand(sql, commandParameters);
            // An empty result raises ItemNotFoundException with the original criteria type and
            // value.
            if (rs.Eof)
            {
                throw ItemNotFoundException.Create(cco.ErrorLookup, new FailedItemDetails("Workflow Map", criteriaTypeVar, criteria));
            }
            // Only the first row is used, even if a name matches several rows.
            info = new WorkflowMapInfo(rs);

            return info;
        }

        /// <summary>
        /// Returns true at the first activity that waits for all inputs. An empty activity list
        /// gives false.
        /// </summary>
        internal bool HasWaitForAllInputsActivities(CallContext cco)
        {
            var activities = GetActivities(cco);
            for (int i = 0; i < activities.Count; i += 1)
            {
                if (activities[i].WaitForAllInputs)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Fetched through the cache by this map's id, so repeated calls can reuse the stored list.
        /// </summary>
        internal ActivityTemplateList GetActivities(CallContext cco)
        {
            return cco.Cache.GetActivityTemplateListFromCache(Id);
        }

        public string[] GetGuidsItemDependsOn()
        {
            return new string[] { _id };
        }
        
        #endregion

        #region Fields

        private readonly string _id;

        #endregion
    }
}
