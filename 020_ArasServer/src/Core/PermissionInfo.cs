/*
 * Loads the access rows of one permission and answers whether the current user may get items under
 * it. The constructor finds the Access relationship table through the cache and reads all rows
 * whose source is the permission id into AccessInfo records. CanGet then matches those records
 * against the current user's identity list.
 */
using System;
using Aras.IOME;
using Aras.Server.Security;

namespace Aras.Server.Core
{
	[Serializable]
	internal class PermissionInfo 
	{
		#region Internal Properties

		internal AccessInfo[] Accesses;

		private string _id;

		#region Getters

		internal string Id
		{
			get
			{
				return _id;
			}
		}

		#endregion Getters


		#endregion Internal Properties


		/// <summary>
		/// Constructor: loads the accesses of the permission with the given id
		/// </summary>
		/// <param name="id"></param>
		/// <param name="cache"></param>
		/// <param name="innovatorDatabase"></param>
		internal PermissionInfo( string id, Cache cache, IInnovatorDatabase innovatorDatabase)
		{
			this._id = id;

			var relType = cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Name, "Access");

			InnovatorDBCommandParameterCollection Params = new InnovatorDBCommandParameterCollection();

			Params.Add("@id", InnovatorDataType.item_, id);

			var SQL = "\r\n"
					+ "SELECT ID, \r\n"
					+ "       RELATED_ID, \r\n"
					+ "       CAN_GET, \r\n"
					+ "       CAN_UPDATE, \r\n"
					+ "       CAN_DISCOVER, \r\n"
					+ "       CAN_CHANGE_ACCESS, \r\n"
					+ "       CAN_DELETE \r\n"
					+ "FROM   " + innovatorDatabase.GetTableName(relType.Instance_data) + "\r\n"
					+ "WHERE  SOURCE_ID = @id ";

			//DB CALL
			InnovatorDataSet rs = innovatorDatabase.ExecuteSelectCommand(SQL, Params);


			// The array length equals the row count, and the loop reads each row once, in result
			// order.
			this.Accesses = new AccessInfo[rs.RowsNumber];

			for (int i = 0; i <= rs.RowsNumber - 1; i++)
			{
				this.Accesses[i] = new AccessInfo(rs);
				rs.MoveNext();
			}
		}

		internal bool CanGet()
		{
			var tmpIdentitiesList = Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList;
			for (int i = 0; i <= this.Accesses.Length - 1; i++)
			{
				AccessInfo accessInfo = this.Accesses[i];
				// Grants access as soon as any row allows get and its related identity is in the
				// current user's list; no rows, or no match, gives false.
				if (accessInfo.CanGet && tmpIdentitiesList.IndexOf(accessInfo.RelatedId) != -1)
				{
					return true;
				}
			}
			return false;
		}
	}
}
