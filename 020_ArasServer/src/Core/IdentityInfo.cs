/*
 * Caches one Identity row's id, names and the flags derived from its classification. Create builds
 * a SELECT filtered by id or by name, throws ArgumentException when that filter finds nothing, and
 * passes the row set to the constructor. The constructor reads only the row set's current row.
 */
using System;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class IdentityInfo : Aras.IOME.ICacheable
    {
        private string _id;
        private string _name;
        private string _keyed_name;
        private bool _is_team;
        private bool _is_alias;
        private bool _is_system;
        private string _classification;

        private IdentityInfo(IInnovatorDataSet rs)
        {
            _id = Conversions.ToString(rs["id", ""]);
            _name = Conversions.ToString(rs["name", ""]);
            _keyed_name = Conversions.ToString(rs["keyed_name", ""]);
            _is_alias = Conversions.ToBoolean(rs["is_alias", false]);
            _classification = Conversions.ToString(rs["classification", ""]);
            // Both checks are ordinal, so a classification of 'system' or 'team' in another case
            // sets neither flag.
            _is_system = string.Equals(_classification, "System", StringComparison.Ordinal);
            // An identity counts as a team either through classification 'Team' or by being a
            // System identity named exactly 'Team'.
            _is_team = string.Equals(_classification, "Team", StringComparison.Ordinal) ||
                    (_is_system && string.Equals(_name, "Team", StringComparison.Ordinal));
        }

        internal string Id
        {
            get
            {
                return _id;
            }
        }

        internal string Name
        {
            get
            {
                return _name;
            }
        }

        internal string KeyedName
        {
            get
            {
                return _keyed_name;
            }
        }

        internal bool IsAlias
        {
            get
            {
                return _is_alias;
            }
        }

        internal bool IsTeam
        {
            get
            {
                return _is_team;
            }
        }
        
        internal static IdentityInfo Create(string criteria, CriteriaType criteriaType, IInnovatorDatabase connection)
        {
            string sqlQuery = @"SELECT id, 
       name, 
       keyed_name, 
       is_alias, 
       classification 
FROM   " + connection.GetTableName("IDENTITY") + @"
";

            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            // The id is bound as an item-typed parameter and the name as a string parameter, so
            // neither value is spliced into the SQL text.
            if (CriteriaType.trueId == criteriaType)
            {
                sqlQuery = sqlQuery + " WHERE id=@id";
                parameters.Add("@id", InnovatorDataType.item_, criteria);
            } 
            else if (CriteriaType.Name == criteriaType)
            {
                sqlQuery = sqlQuery + " WHERE name=@name";
                parameters.Add("@name", InnovatorDataType.string_, criteria);
            }

            InnovatorDataSet rs = connection.ExecuteSelectCommand(sqlQuery, parameters);

            // Only an empty result raises. When several identities share a name, the constructor
            // takes whichever row the database returns first.
            if (rs.Eof)
            {
                if (CriteriaType.trueId == criteriaType)
                { 
                    throw new System.ArgumentException("No identities found with id=" + criteria); 
                }
                else if (CriteriaType.Name == criteriaType)
                { 
                    throw new System.ArgumentException("No identities found with name=" + criteria); 
                }
            }
            return new IdentityInfo(rs);
        }

        public string[] GetGuidsItemDependsOn()
        {
            return new string[] { _id };
        }
    }
}
