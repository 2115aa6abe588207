/*
 * Builds the list of life cycle states whose source is a given item. It finds the table of the
 * relationship type named "Life Cycle State" through the call context's cache, selects the ids of
 * the rows with that source, and loads each state with its own LCSInfo.Create query. The cache
 * dependencies are the ids of all loaded states.
 */
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;

namespace Aras.Server.Core
{
	[Serializable]
	internal class LCStatesList : ICacheable
	{
		private List<LCSInfo> _list = new List<LCSInfo>();

		#region Creation Logic
		internal LCStatesList(CallContext cco, string sourceId, InnovatorDatabase connection)
		{
			var relType = cco.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Name, "Life Cycle State");

			var SQL = "SELECT [ID] FROM " + connection.GetTableName(relType) + " WHERE [SOURCE_ID] = @source_id";

			InnovatorDBCommandParameterCollection Params = new InnovatorDBCommandParameterCollection();

			Params.Add("@source_id", InnovatorDataType.item_, sourceId);

			InnovatorDataSet rs = connection.ExecuteSelectCommand(SQL, Params);

			while (!rs.Eof)
			{
				// This runs one extra query per state. Entries follow the order in which rows come
				// back, because the SELECT has no ORDER BY.
				this._list.Add(LCSInfo.Create(Conversions.ToString(rs["id"]), connection));

				rs.MoveNext();
			}
		}
		#endregion Creation Logic

		#region Indexer Internal Interface

		public LCSInfo this[int index]
		{
			get { return _list[index]; }
		}

		/// <summary>
		///  Number of Life Cycle states in List
		/// </summary>
		internal int Count
		{
			get { return _list.Count; }
		}

		#endregion Indexer Internal Interface

		#region ICachable interface implementation
		public string[] GetGuidsItemDependsOn()
		{
			string[] result = new string[_list.Count];

			// Copies each entry's id in list order, so the result has exactly Count elements.
			for (int i = 0; i <= _list.Count - 1; i++)
			{
				result[i] = this._list[i].Id;
			}

			return result;
		}
		#endregion ICachable interface implementation
	}
}
