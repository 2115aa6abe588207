/*
 * Loads one life cycle state row by id, together with a derived flag that tells whether any state
 * email row points at it, and exposes the columns as read-only values. The static Create runs one
 * parameterized query and returns null when no row matches. CreateEmpty gives an instance whose
 * fields all keep their defaults. The cache dependency is the state id alone, and ToXml copies a
 * subset of the fields as attributes onto an element the caller supplies.
 */
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Xml;

namespace Aras.Server.Core
{
	[Serializable]
	internal class LCSInfo: ICacheable
	{
		#region Private Properties

		private string _id;
		private string _source_id;
		private string _name;
		private string _keyed_name;
		private string _state_permission_id;
		private bool _set_is_released;
		private bool _set_not_lockable;
		private string _item_behavior;
		private string _workflow;
		private string _history_template;
		private bool _has_email;

		#endregion Private Properties

		#region Private Creation Logic

		private LCSInfo()
		{
		}

		/// <summary>
		/// Each column lookup passes a default, so an absent column yields null for the text fields
		/// and false for the three flags.
		/// </summary>
		private LCSInfo(IInnovatorDataSet rs)
		{
			this._id = Conversions.ToString(rs["id", null]);
			this._source_id = Conversions.ToString(rs["source_id", null]);
			this._name = Conversions.ToString(rs["name", null]);
			this._keyed_name = Conversions.ToString(rs["keyed_name", null]);
			this._set_is_released = Conversions.ToBoolean(rs["set_is_released", false]);
			this._set_not_lockable = Conversions.ToBoolean(rs["set_not_lockable", false]);
			this._state_permission_id = Conversions.ToString(rs["state_permission_id", null]);
			this._item_behavior = Conversions.ToString(rs["item_behavior", null]);
			this._workflow = Conversions.ToString(rs["workflow", null]);
			this._history_template = Conversions.ToString(rs["history_template", null]);
			this._has_email = Conversions.ToBoolean(rs["has_email", false]);
		}

		#endregion Private Creation Logic

		#region Internal Properties

		internal bool DoFloatToTheLatestVersion
		{
			get
			{
				// True only for the exact, case-sensitive values "float" or "hard_float"; a null
				// or any other behavior gives false.
				return (string.Equals(this.Item_behavior, "float", StringComparison.Ordinal) || string.Equals(this.Item_behavior, "hard_float", StringComparison.Ordinal));
			}
		}

		#region getters

		internal string Id
		{
			get
			{
				return _id;
			}
		}

		internal string SourceID
		{
			get
			{
				return _source_id;
			}
		}

		internal string Name
		{
			get
			{
				return _name;
			}
		}

		internal string Keyed_Name
		{
			get
			{
				return _keyed_name;
			}
		}

		internal string State_permission_id
		{
			get
			{
				return _state_permission_id;
			}
		}

		internal bool Set_is_released
		{
			get
			{
				return _set_is_released;
			}
		}

		internal bool Set_not_lockable
		{
			get
			{
				return _set_not_lockable;
			}
		}

		internal string Item_behavior
		{
			get
			{
				return _item_behavior;
			}
		}

		internal string Workflow
		{
			get
			{
				return _workflow;
			}
		}

		internal string HistoryTemplate
		{
			get
			{
				return _history_template;
			}
		}

		internal bool HasEmail
		{
			get
			{
				return _has_email;
			}
		}

		#endregion getters

		#endregion Internal Properties

		#region Internal Methods

		internal static LCSInfo Create(string id, IInnovatorDatabase connection)
		{
			// Both table names come from the connection. The id is bound once as @id but used
			// twice: in the outer WHERE and in the correlated EXISTS, which yields '1' when some
			// STATE_EMAIL row has this state as its source and '0' otherwise.
			var SQL = "SELECT [id], \r\n"
					+ "       [name], \r\n"
					+ "       [keyed_name], \r\n"
					+ "       [state_permission_id], \r\n"
					+ "       [source_id], \r\n"
					+ "       [set_is_released], \r\n"
					+ "       [set_not_lockable], \r\n"
					+ "       [item_behavior], \r\n"
					+ "       [workflow], \r\n"
					+ "       history_template, \r\n"
					+ "       ( CASE \r\n"
					+ "           WHEN EXISTS(SELECT [id] \r\n"
					+ "                       FROM   " + connection.GetTableName("STATE_EMAIL") + "\r\n"
					+ "                       WHERE  [source_id] = @id) THEN '1' \r\n"
					+ "           ELSE '0' \r\n"
					+ "         END )                         AS [has_email] \r\n"
					+ "FROM   " + connection.GetTableName("LIFE_CYCLE_STATE") + "\r\n"
					+ "WHERE  [id] = @id ";

			InnovatorDBCommandParameterCollection Params = new InnovatorDBCommandParameterCollection();

			Params.Add("@id", InnovatorDataType.item_, id);

			InnovatorDataSet rs = connection.ExecuteSelectCommand(SQL, Params);

			// A missing state gives null rather than an empty instance, so callers must check the
			// result.
			if (rs.Eof) return null;

			return new LCSInfo((IInnovatorDataSet)rs);
		}

		/// <summary>
		/// Creates object for items that don't have life cycle state.
		/// </summary>
		/// <returns></returns>
		internal static LCSInfo CreateEmpty()
		{
			return new LCSInfo();
		}

		#endregion Internal Methods

		#region ICacheable interface implementation

		public string[] GetGuidsItemDependsOn()
		{
			// For an instance made by CreateEmpty this array holds a single null id.
			return new string[] { this._id };
		}

		#endregion ICachable implementation

		/// <summary>
		/// Fills the caller's element in place and returns that same element; both booleans are
		/// written as "1" or "0".
		/// </summary>
		internal XmlElement ToXml(XmlElement LSC)
		{
			string strSetReleased = null as string;
			string strSetNotLockable = null as string;

			if (this._set_is_released == true)
			{
				strSetReleased = "1";
			}
			else
			{
				strSetReleased = "0";
			}
			if (this._set_not_lockable == true)
			{
				strSetNotLockable = "1";
			}
			else
			{
				strSetNotLockable = "0";
			}

			LSC.SetAttribute("id", this._id);
			LSC.SetAttribute("name", this._name);
			// The released flag is written under two attribute names, with and without a leading
			// underscore, and both hold the same value.
			LSC.SetAttribute("_set_is_released", strSetReleased);
			LSC.SetAttribute("set_is_released", strSetReleased);
			LSC.SetAttribute("set_not_lockable", strSetNotLockable);
			LSC.SetAttribute("item_behavior", this._item_behavior);

			return LSC;
		}
	}
}
