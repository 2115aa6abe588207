using System;
using System.Data;

namespace Aras.Client.Controls.error_list
{
	/// <summary>
	/// A typed DataSet with one table, error_flat: a row per validation error, with the type,
	/// the property (empty for an error of the type itself), the code and the expected and
	/// current values.
	/// </summary>
	[Serializable]
	[System.ComponentModel.DesignerCategory("code")]
	internal class error_list_flat : DataSet
	{
		private error_flatDataTable tableerror_flat;

		public error_list_flat()
		{
			DataSetName = "error_list_flat";
			tableerror_flat = new error_flatDataTable();
			Tables.Add(tableerror_flat);
		}

		public error_flatDataTable error_flat
		{
			get { return tableerror_flat; }
		}

		public class error_flatDataTable : DataTable
		{
			public error_flatDataTable()
				: base("error_flat")
			{
				foreach (string column in new string[] { "type", "property", "code", "expected", "current" })
				{
					Columns.Add(column, typeof(string));
				}
			}

			protected override Type GetRowType()
			{
				return typeof(error_flatRow);
			}

			protected override DataRow NewRowFromBuilder(DataRowBuilder builder)
			{
				return new error_flatRow(builder);
			}
		}

		/// <summary>
		/// A row's values; reading an empty (DBNull) one throws StrongTypingException.
		/// </summary>
		public class error_flatRow : DataRow
		{
			internal error_flatRow(DataRowBuilder builder)
				: base(builder)
			{
			}

			public string type
			{
				get { return GetValue("type"); }
			}

			public string property
			{
				get { return GetValue("property"); }
			}

			public string code
			{
				get { return GetValue("code"); }
			}

			private string GetValue(string column)
			{
				if (IsNull(column))
				{
					throw new StrongTypingException("The value for column '" + column + "' in table 'error_flat' is DBNull.", null);
				}
				return (string)this[column];
			}
		}
	}
}
