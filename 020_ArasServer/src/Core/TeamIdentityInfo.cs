/*
 * Immutable record of one team identity row: its id, role, team id and related id, with read-only
 * access for cache consumers.
 */
using System;
using Aras.IOME;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class TeamIdentityInfo : ICacheable
    {
        private string _id;
        private string _team_role;
        private string _source_id;
        private string _related_id;
        
        internal TeamIdentityInfo(string id, string team_role, string source_id, string related_id)
        {
            _id = id;
            _team_role = team_role;
            _source_id = source_id;
            _related_id = related_id;
        }

        internal string Id
        {
            get { return _id; }
        }
        
        internal string Team_role
        {
            get { return _team_role; }
        }

        internal string Related_id
        {
            get { return _related_id; }
        }
        
        internal string Source_id
        {
            get { return _source_id; }
        }

        /// <summary>
        /// Returns all four stored values in a fixed order (id, role, source id, related id),
        /// including the role.
        /// </summary>
        public string[] GetGuidsItemDependsOn()
        {
            return new string[]{ Id, Team_role, Source_id, Related_id };
        }
    }
}
