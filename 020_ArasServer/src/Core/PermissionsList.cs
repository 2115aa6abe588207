/*
 * Loads, for one item type, the permissions linked to it through the "Allowed Permission"
 * relationship and keeps one PermissionInfo per linked id. The ids come from a parameterised query
 * on that relationship's table. The list then answers two questions: which permission ids pass
 * CanGet, and which ids the cached list depends on.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using IC = Aras.Server.Core;

namespace Aras.Server.Core
{
	[Serializable()]
	internal class PermissionsList : Aras.IOME.ICacheable
	{
    /// <summary>
    /// Filled once by the constructor, in the row order the query returns; empty when the item type
    /// has no linked permissions.
    /// </summary>
    private PermissionInfo[] _permissions;

		internal PermissionsList(string itemTypeId, Cache cache, IC.IInnovatorDatabase innovatorDatabase)
		{
      string[] idsPermissions = GetListOfPermissionIds(itemTypeId, cache, innovatorDatabase);
      _permissions = new PermissionInfo[idsPermissions.Length];
      for (int i = 0; i < idsPermissions.Length; i++)
      {
        _permissions[i] = new PermissionInfo(idsPermissions[i], cache, innovatorDatabase);
      }
		}

    /// <summary>
    /// Keeps array order; returns an empty list when no permission passes CanGet.
    /// </summary>
    internal IList<string> GetAllowingCanGet()
		{
      var result = new List<string>(_permissions.Length);
      for (int i = 0; i < _permissions.Length; i++)
      {
        PermissionInfo pi = _permissions[i];
        if (pi.CanGet())
        {
          result.Add(pi.Id);
        }
      }
      return result;
		}

    private static string[] GetListOfPermissionIds(string itemTypeId, Cache cache, IC.IInnovatorDatabase innovatorDatabase)
    {
      // The relationship type's Instance_data gives the table whose rows link this item type to
      // permission ids.
      RelationshipTypeInfo itemType_Permissions = cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Name, "Allowed Permission");

      var sqlParams = new IC.InnovatorDBCommandParameterCollection();
      sqlParams.Add("@id", IC.InnovatorDataType.item_, itemTypeId);
      var sql = @"
SELECT DISTINCT [RELATED_ID] 
FROM   " + innovatorDatabase.GetTableName(itemType_Permissions.Instance_data) + @"
WHERE  [SOURCE_ID] = @id
       AND RELATED_ID IS NOT NULL ";
      IC.InnovatorDataSet dataSet = innovatorDatabase.ExecuteSelectCommand(sql, sqlParams);

      // DISTINCT plus the NOT NULL filter make each entry a unique, non-null id.
      var related_ids = new string[dataSet.RowsNumber];
      for (int j = 0; j < dataSet.RowsNumber; j++)
      {
        related_ids[j] = dataSet["related_id"].ToString();
        dataSet.MoveNext();
      }

      return related_ids;
    }


		public string[] GetGuidsItemDependsOn()
		{
			// Each permission contributes its own id first, then every id its access entries
			// report.
			List<string> list = new List<string>(_permissions.Length * 3);
      for (int i = 0; i < _permissions.Length; i++)
      {
        PermissionInfo pi = _permissions[i];
        list.Add(pi.Id);
        for (int j = 0; j < pi.Accesses.Length; j++)
          list.AddRange(pi.Accesses[j].GetGuidsItemDependsOn());
      }
			return list.ToArray();
		}
	}
}
