/*
 * Holds the flags of one activity template, read by id from the database, so that they can be
 * cached and used for workflow decisions. Create looks up the "Activity Template" item type in the
 * cache, fetches a single row by id, and hands it to the private constructor. The constructor
 * copies the fields once, and the read-only properties expose them afterwards.
 */
using System;
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class ActivityTemplateInfo : ICacheable
    {
        #region Constructors

        /// <summary>
        /// Copies the row's values into readonly fields. The second indexer argument is the
        /// fallback, so a missing id gives null and each missing flag gives false.
        /// </summary>
        private ActivityTemplateInfo(IInnovatorDataSet rs)
        {
            _id = Conversions.ToString(rs["id", null]);
            _isEnd = Conversions.ToBoolean(rs["is_end", false]);
            _isStart = Conversions.ToBoolean(rs["is_start", false]);
            _waitForAllInputs = Conversions.ToBoolean(rs["wait_for_all_inputs", false]);
        }

        #endregion

        #region Properties

        internal string Id
        {
            get { return _id; }
        }

        internal bool WaitForAllInputs
        {
            get { return _waitForAllInputs; }
        }

        internal bool IsStart
        {
            get { return _isStart; }
        }

        internal bool IsEnd
        {
            get { return _isEnd; }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Only way to build an instance. It resolves the item type through the cache and then
        /// makes one database read for the requested columns of the row with this id.
        /// </summary>
        internal static ActivityTemplateInfo Create(
          IInnovatorDatabase connection, IErrorLookup errorLookup,
          Cache cache, string id
        )
        {
            var itemType = cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Template");
            var rs =
              DB.GetItemInfoFromDatabaseById(
                connection, errorLookup,
                itemType,
                new[] { "id", "is_start", "is_end", "name", "wait_for_all_inputs" }, id
              );
            return new ActivityTemplateInfo(rs);
        }

        /// <summary>
        /// Reports the ids this cached entry depends on, which here is only the template's own id.
        /// </summary>
        public string[] GetGuidsItemDependsOn()
        {
            return new string[] { _id };
        }

        #endregion

        #region Fields

        private readonly string _id;
        private readonly bool _isEnd;
        private readonly bool _isStart;
        private readonly bool _waitForAllInputs;

        #endregion
    }
}
