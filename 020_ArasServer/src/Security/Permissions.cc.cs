/*
 * Works out which identity ids a user holds, for building SQL permission filters and checking
 * super-user rights. The user's alias identities are read from the ALIAS table. They are then
 * expanded through the MEMBER table by a recursive query into every group reached, with World
 * included. Initialize builds one instance and stores it in the session under a fixed key, and
 * Current reads it back from the HTTP session. The static grant, revoke and super-user checks all
 * act on the instance Current returns.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using Aras.Server.Core;
using Aras.VisualBasic.CompilerServices;

#pragma warning disable 612, 618

namespace Aras.Server.Security
{
	/// <summary>
	/// Marked serializable so the runtime can serialize instances, as some session-state modes
	/// require for objects kept in session.
	/// </summary>
	[Serializable]
	public class Permissions
	{
		/// <summary>
		/// Direct alias identities of the user; RevokeIdentityImplementation refuses to remove
		/// these from the full list.
		/// </summary>
		private readonly List<string> _aliasIdentitiesList;
		/// <summary>
		/// Aliases plus every group reached through membership, plus World; grant, revoke and
		/// SetIdentitiesList change only this list.
		/// </summary>
		private readonly List<string> _allIdentitiesList;
		/// <summary>
		/// Session key shared by Current (read) and Initialize (write).
		/// </summary>
		private const string SessionKeyForCurrent = "CurrentPermissions";

		private Permissions(IInnovatorDatabase innovatorDb, string userId)
		{
			PopulateIdentityListsFromDb(innovatorDb, userId, out _aliasIdentitiesList, out _allIdentitiesList);
		}

		/// <summary>
		/// Both lists are filled from the same alias array, so every alias id is also in the full
		/// list.
		/// </summary>
		internal static void PopulateIdentityListsFromDb(IInnovatorDatabase innovatorDb, string userId, out List<string> aliasIdentitiesList, out System.Collections.Generic.List<string> allIdentitiesList)
		{
			string[] rArr = GetAliasIdentitiesCollection(innovatorDb, userId);
			aliasIdentitiesList = new List<string>(rArr);
			allIdentitiesList = new List<System.String>(GetIdentitiesCollection(innovatorDb, rArr, true));
		}

		/// <summary>
		/// Quoted, comma-separated form for SQL IN clauses, for example 'A','B'.
		/// </summary>
		public string AliasIdentitiesList
		{
			get { return ConvertCollectionToSqlList(_aliasIdentitiesList); }
		}

		public string IdentitiesList
		{
			get { return ConvertCollectionToSqlList(_allIdentitiesList); }
		}

		internal List<string> CurrentUserIdentitiesList
		{
			get { return _allIdentitiesList; }
		}

		/// <summary>
		/// Null when there is no HTTP context or nothing is stored under the key, so callers that
		/// dereference it need Initialize to have stored an instance.
		/// </summary>
		public static Permissions Current
		{ 
			get
			{
				Permissions result = null;
				if (HttpContext.Current != null)
				{
					result = (Permissions)HttpContext.Current.Session[SessionKeyForCurrent];
				}
				return result;
			}
		}

		internal string[] GetIdentitiesList()
		{
			return _allIdentitiesList.ToArray();
		}

		internal string[] GetIsAliasIdentitiesList()
		{
			return _aliasIdentitiesList.ToArray();
		}

		/// <summary>
		/// A null argument leaves the list unchanged; otherwise the whole full list is replaced,
		/// and the alias list is not touched.
		/// </summary>
		internal void SetIdentitiesList(string[] identityIds)
		{
			if (identityIds != null)
			{
				_allIdentitiesList.Clear();
				_allIdentitiesList.AddRange(identityIds);
			}
		}

		/// <summary>
		/// Returns true only when the id was not already present, so granting twice leaves one
		/// entry.
		/// </summary>
		private bool GrantIdentityImplementation(Identity identity)
		{
			string id = identity.Id;
            
			if (!_allIdentitiesList.Contains(id))
			{
				_allIdentitiesList.Add(id);
				return true;
			}
			return false;
		}

        /// <summary>
        /// Alias identities cannot be revoked (false); any other id is removed and true is returned
        /// even if it was absent.
        /// </summary>
        private bool RevokeIdentityImplementation(Identity identity)
        {
            string id = identity.Id;

            if (_aliasIdentitiesList.Contains(id))
            {
                return false;
            }

            _allIdentitiesList.Remove(id);
            return true;
        }

		/// <summary>
		/// This method will return a list of identitiy id strings that are aliases of the user passed in
		/// </summary>
		internal static string[] GetAliasIdentitiesCollection(IInnovatorDatabase innovatorDatabase, string userId)
		{
			if (innovatorDatabase == null)
				throw new ArgumentNullException("innovatorDatabase");
            if (userId == null)
                throw new ArgumentNullException("userId");

			// The current time is spliced into the SQL as the database's own now expression, so
			// rows with open (NULL) or current FROM_DATE/END_DATE ranges count.
			var nowDatetime = innovatorDatabase.sqlNow();

			string sql = string.Concat(@"SELECT DISTINCT [RELATED_ID] 
FROM   ", innovatorDatabase.GetTableName("ALIAS"), @"
WHERE  SOURCE_ID = @id 
       AND RELATED_ID IS NOT NULL 
       AND ( FROM_DATE IS NULL 
              OR FROM_DATE <= ", nowDatetime ,@" ) 
       AND ( END_DATE IS NULL 
              OR END_DATE >= ", nowDatetime , " ) ");

			var queryParameters = new InnovatorDBCommandParameterCollection();
			queryParameters.Add("@id", InnovatorDataType.item_, userId);
			// An empty array is returned when the user has no active alias rows.
			var returnArray = new string[0];
            InnovatorDataSet rsUserIdentities = innovatorDatabase.ExecuteSelectCommand(sql, queryParameters);
			// Reads exactly RowsNumber rows, advancing the cursor after each.
			if (!rsUserIdentities.Eof)
			{
				returnArray = new string[rsUserIdentities.RowsNumber];
				for (int i = 0; i <= rsUserIdentities.RowsNumber - 1; i++)
				{
					returnArray[i] = Conversions.ToString(rsUserIdentities["RELATED_ID"]);
					rsUserIdentities.MoveNext();
				}
			}
			return returnArray;
		}

		/// <summary>
		/// Each non-null item is escaped, quoted and followed by a comma, and the final comma is
		/// cut off; an empty list yields an empty string.
		/// </summary>
		private static string ConvertCollectionToSqlList(IList<string> strCollection)
		{
			if (strCollection == null)
				throw new ArgumentNullException("strCollection");
            var count = strCollection.Count;

			if (count == 0)
			{
				return "";
			}
            var rs = new StringBuilder(32 * count);
            for(int i = 0; i <= count - 1; i++)
            {
                var item = strCollection[i];

                if (item != null)
                {
                    rs.Append("'");
                    rs.Append(DB.EscapeString(item));
                    rs.Append("',");
                }
            }

            return rs.ToString(0, rs.Length - 1);
		}

		/// <summary>
		/// Reuses the instance Current returns; otherwise loads identities from the database and
		/// stores the new instance in the call context's session.
		/// </summary>
		internal static Permissions Initialize(CallContext cco, IInnovatorDatabase innovatorDb, string userId)
		{
            var result = Current;
            if (result == null)
            {
                result = new Permissions(innovatorDb, userId);
                cco.SessionII[Permissions.SessionKeyForCurrent] = result;
            }
			return result;
		}

		public static string[] GetAncestorIdentityIds(IInnovatorDatabase innovatorDatabase, string[] identityIds)
		{
			List<string> systemIdentities = new List<string>(
				new[]
					{
						SysIdentities.Creator, SysIdentities.Manager, SysIdentities.Owner, SysIdentities.Team,
						SysIdentities.Team_Guest, SysIdentities.Team_Manager, SysIdentities.Team_Member,
						SysIdentities.World
					});

			if (innovatorDatabase == null)
				throw new ArgumentNullException("innovatorDatabase");

			if (identityIds == null)
				throw new ArgumentNullException("identityIds");

			// FirstOrDefault returns null when no id matches, so any system identity in the input
			// raises NotImplementedException.
			if (identityIds.FirstOrDefault(systemIdentities.Contains) != null)
			{
				// Calculation of ancestor identities of system identities is not implemented.
				throw new NotImplementedException();
			}

			// Walks from member to group (true direction), so this holds the inputs, World and
			// every group above them.
			List<string> allDescendants = GetIdentitiesCollection(innovatorDatabase, identityIds, true);
            
			// "allDescendants" is a list of all ancestors at this point, but we wish to return only the requested identity list, 
			// so remove the ids from identityIds and worldId.
			var temp = allDescendants.FindAll(p => !identityIds.Contains(p) && p != SysIdentities.World);

			return temp.ToArray();
		}

		/// <summary>
		/// Walks from group to member, so the result is every identity contained, directly or
		/// indirectly, in the given groups; World is not added in this direction.
		/// </summary>
		public static string[] GetDescendantIdentityIds(IInnovatorDatabase innovatorDatabase, string[] identityIds)
		{
			if (innovatorDatabase == null)
				throw new ArgumentNullException("innovatorDatabase");

			if (identityIds == null)
				throw new ArgumentNullException("identityIds");

			List<string> systemIdentities = new List<string>(
				new[]
					{
						SysIdentities.Creator, SysIdentities.Manager, SysIdentities.Owner, SysIdentities.Team,
						SysIdentities.Team_Guest, SysIdentities.Team_Manager, SysIdentities.Team_Member,
						SysIdentities.World
					});

			if (identityIds.FirstOrDefault(systemIdentities.Contains) != null)
			{
				// Calculation of descendant identities of system identities is not implemented.
				throw new NotImplementedException();
			}

			List<string> allAncestors = GetIdentitiesCollection(innovatorDatabase, identityIds, false);

			// "allAncestors" is a list of all descendants at this point, but we wish to return only the requested identity list, 
			// so remove the ids from identityIds.
			var temp = allAncestors.FindAll(p => !identityIds.Contains(p));
           
			return temp.ToArray();
		}

		/// <summary>
		/// Returns the distinct input ids, World when walking upward, and every identity reached
		/// through active MEMBER rows, in that order without duplicates.
		/// </summary>
		internal static List<string> GetIdentitiesCollection(IInnovatorDatabase conn, IList<string> aliasIdentityIds, bool fromRelatedToSourceDirection)
		{
			List<String> rs = new System.Collections.Generic.List<String>();
			for (int i = 0; i <= aliasIdentityIds.Count - 1; i++)
			{
				var item = aliasIdentityIds[i];

				if (!rs.Contains(item))
				{
					rs.Add(item);
				}
			}

			// Adding World before the query lets groups that contain World be reached too, since
			// every user counts as a member of it.
			if (fromRelatedToSourceDirection && !rs.Contains(SysIdentities.World))
            {
                rs.Add(SysIdentities.World);
            }

			if (rs.Count > 0)
			{
				string autiliaryRelationshipColumn = "SOURCE_ID";
				string groupOrUserRelationshipColumn = "RELATED_ID";

				// With true, the query matches the member side (RELATED_ID) and returns the group
				// side (SOURCE_ID); false swaps the columns to walk downward.
				if (!fromRelatedToSourceDirection)
				{
					autiliaryRelationshipColumn = "RELATED_ID";
					groupOrUserRelationshipColumn = "SOURCE_ID";
				}

				// The source-side criterion uses NotEqual against the start set, so the starting
				// rows lead out of the set rather than back into it.
				var srcCriteria = new ItemCriteria(null, autiliaryRelationshipColumn, rs);
				srcCriteria.SetCriteriaCondition(ItemCriteriaCondition.NotEqual);
				srcCriteria.ParamName = "@source_idlist";

                ItemCriteria relCriteria = new ItemCriteria(null, groupOrUserRelationshipColumn, rs);
                relCriteria.ParamName = "@related_idlist";

				// The recursive CTE starts from active rows linking the set outward, then
				// repeatedly follows rows whose other column equals an id already found. Rows
				// pointing to themselves are skipped. Example: A in group G, G in group H gives G
				// and H for start set A.
				var sqlWhereFormat = @"WITH SourceIds(ID) 
     AS (SELECT DISTINCT {3} 
         FROM   {0} 
         WHERE  " + relCriteria.SqlClause + @"
                AND " + srcCriteria.SqlClause + @"
                AND ( FROM_DATE IS NULL 
                       OR FROM_DATE <= {2} ) 
                AND ( END_DATE IS NULL 
                       OR END_DATE >= {2} ) 
         UNION ALL 
         SELECT MR.{3} 
         FROM   {0} MR 
                INNER JOIN SourceIds AS SI 
                  ON MR.{4} = SI.ID 
                     AND MR.{3} != SI.ID 
         WHERE  ( MR.FROM_DATE IS NULL 
                   OR MR.FROM_DATE <= {2} ) 
                AND ( MR.END_DATE IS NULL 
                       OR MR.END_DATE >= {2} )) 
SELECT DISTINCT ID 
FROM   SourceIds ";
                
                 // Placeholders are {0} table, {2} current time, {3} returned column and {4} join
                 // column; the id lists reach the query as the criteria parameters.
                 string selectSql = String.Format(System.Globalization.CultureInfo.InvariantCulture, sqlWhereFormat,
												conn.GetTableName("MEMBER"), "'" + String.Join("','", rs.ToArray()) + "'",
				                               conn.sqlNow(),            
												autiliaryRelationshipColumn,
												groupOrUserRelationshipColumn);

				var queryParameters = new InnovatorDBCommandParameterCollection();
				queryParameters.Add(srcCriteria);
                queryParameters.Add(relCriteria);

				var rsIdentityIds = conn.ExecuteSelectCommand(selectSql, queryParameters);
                // New ids are appended after the inputs, skipping any already present.
                while (!rsIdentityIds.Eof)
                {	
                    string id = Conversions.ToString(rsIdentityIds["id"]);
                    if (!rs.Contains(id))
                    {
                        rs.Add(id);
                    }
                    rsIdentityIds.MoveNext();
                }
			}
			return rs;
		}

		/// <summary>
		/// Computes the same SQL list as IdentitiesList straight from the database, without using
		/// or storing a session instance.
		/// </summary>
		public static string GetIdentitiesList(IInnovatorDatabase innovatorDatabase, string userId)
		{ 
            return ConvertCollectionToSqlList(GetIdentitiesCollection(innovatorDatabase, GetAliasIdentitiesCollection(innovatorDatabase, userId), true));
		}

        /// <summary>
        /// Acts on the session instance from Current, so the change lasts only for that session.
        /// </summary>
        public static bool GrantIdentity(Identity identity)
        {
            return Current.GrantIdentityImplementation(identity);
        }

        public static bool RevokeIdentity(Identity identity)
        {
            return Current.RevokeIdentityImplementation(identity);
        }

        /// <summary>
        /// With adminOk, Super User or Administrators membership passes; without it only Super User
        /// does. Otherwise the looked-up message is thrown as a general server fault.
        /// </summary>
        internal static void ThrowErrorIfNotSuperUser(IErrorLookup errorLookup, string operation, bool adminOk)
        {
            var errorFound = false;
            string msg = "";
            if (adminOk)
            {
                if (!UserHasRootOrAdminIdentityInternal())
                {
                    errorFound = true;
                    msg = errorLookup.Lookup("not_root_or_admin_error", operation);
                }
            }
            else
            {
                if (!UserHasRootIdentityInternal())
                {
                    errorFound = true;
                    msg = errorLookup.Lookup("not_root_error", operation);
                }
            }

            if (errorFound)
            {
                throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, msg);
            }
        }

		/// <summary>
		/// Checks the full list, so membership reached through groups also counts.
		/// </summary>
		internal static bool UserHasRootIdentityInternal()
        {
            var identitiesList = Current.CurrentUserIdentitiesList;

			// Member of Super User
			return Core.Permissions.IdentityListHasId(identitiesList, SysIdentities.Super_User);
        }

        internal static bool UserHasRootOrAdminIdentityInternal()
        {
            var identitiesList = Current.CurrentUserIdentitiesList;
			// Member of Super User or Administrators
			return Core.Permissions.IdentityListHasId(identitiesList, SysIdentities.Super_User, SysIdentities.Administrators);
        }
	}
}
