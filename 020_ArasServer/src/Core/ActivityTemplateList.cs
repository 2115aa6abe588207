/*
 * Collects the activity templates linked to one source item. The constructor reads every "Workflow
 * Map Activity" row whose source_id matches. For each row's related_id it builds an
 * ActivityTemplateInfo, so every linked template costs its own database read. The result is an
 * indexed, read-only list whose dependency ids are the template ids.
 */
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using Aras.Server.Core;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class ActivityTemplateList : ICacheable
    {
        #region Constructors

        internal ActivityTemplateList(CallContext cco, string sourceId)
        {
            InnovatorDatabase innovator = cco.DB.InnDatabase;
            var itemType = cco.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Map Activity");
            // Matches rows on source_id only, and related_id is the only column requested.
            var workflowMapActivityCriteria = new ItemCriteria(cco.ErrorLookup, "source_id", new[] { sourceId });
            var workflowMapActivityRs =
              DB.GetItemInfoFromDatabase(innovator, cco.ErrorLookup, itemType, new[] { "related_id" }, workflowMapActivityCriteria);
            // Walks the record set forward to its end. Without MoveNext the loop would never reach
            // Eof.
            while (!workflowMapActivityRs.Eof)
            {
                _list.Add(ActivityTemplateInfo.Create(innovator, cco.ErrorLookup, cco.Cache, Conversions.ToString(workflowMapActivityRs["related_id"])));
                workflowMapActivityRs.MoveNext();
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Index bounds follow List&lt;T&gt;, so an index outside 0..Count-1 throws.
        /// </summary>
        public ActivityTemplateInfo this[int index]
        {
            get { return _list[index]; }
        }

        internal int Count
        {
            get { return _list.Count; }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Returns the template ids in the order the rows were read. For example, three linked
        /// templates give a three-element array, and an empty list gives an empty array.
        /// </summary>
        public string[] GetGuidsItemDependsOn()
        {
            var result = new string[_list.Count];
            for (int i = 0; i <= _list.Count - 1; i += 1)
            {
                result[i] = _list[i].Id;
            }
            return result;
        }

        #endregion

        #region Fields

        /// <summary>
        /// Initial capacity of 10. The list grows past that as needed.
        /// </summary>
        private readonly List<ActivityTemplateInfo> _list = new List<ActivityTemplateInfo>(10);

        #endregion
    }
}
