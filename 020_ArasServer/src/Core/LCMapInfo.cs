/*
 * Holds the id, name and start state of one Life Cycle Map item. Create finds that item type in
 * the cache, reads the id, name and start_state columns for one id from the database, and then
 * resolves the start state through the cache. The state list and the cache dependency are both
 * keyed by the map id.
 */
using System;
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    [Serializable]
    internal class LCMapInfo : ICacheable
    {
        private string _id;
        private string _name;
        private string _start_state_id;
        private LCSInfo _start_state;

        /// <summary>
        /// Only the current row is read. The start state object is left unset here because the
        /// constructor has no cache access.
        /// </summary>
        private LCMapInfo(IInnovatorDataSet rs)
        {
            _id = Conversions.ToString(rs["id", null]);
            _name = Conversions.ToString(rs["name", null]);
            _start_state_id = Conversions.ToString(rs["start_state", null]);
        }

        internal string Id => _id;

        internal string Name => _name;

        internal LCSInfo StartState => _start_state;

        internal string StartStateID => _start_state_id;

        internal static LCMapInfo Create(CallContext cco, string id, IInnovatorDatabase connection)
        {

            ItemTypeInfo Relation_Item_Type = cco.Cache.GetItemTypeFromCache(CriteriaType.Name, "Life Cycle Map");
            

            // executing query
            IInnovatorDataSet dsItem = DB.GetItemInfoFromDatabase(connection, cco.ErrorLookup, 
                Relation_Item_Type, new string[] { "id", "name", "start_state" }, 
                new ItemCriteria(cco.ErrorLookup, "id", new string[] { id }));

            var item = new LCMapInfo(dsItem);
            // The start state object is filled after construction from the id read from the row.
            item._start_state = cco.Cache.GetLCSFromCache_New(item._start_state_id);
            return item;
        }

        internal LCStatesList GetStates(Cache cache)
        {
            // States are not stored on this object; each call asks the cache for the states of
            // this map id.
            return cache.GetLcStatesFromCache(_id);
        }

        public string[] GetGuidsItemDependsOn()
        {
            // The cached map depends only on its own id, not on its states.
            return new[] { _id };
        }
    }
}
