/*
 * Provides a forward-only cursor over an ADO.NET DataSet that tracks a current table, a current
 * row index and a lazily cached DataRow. Callers read fields through the indexers or the Value
 * methods, advance with MoveNext until Eof, and switch tables with NextRecordset. Moving the
 * cursor clears the cached row, so the next read fetches the row at the new index.
 */
namespace Aras.Server.Core
{
    using System;
    using System.Data;
    using System.IO;
    using System.Resources;
	using Microsoft.VisualBasic;
	using Aras.VisualBasic.CompilerServices;

    public class InnovatorDataSet : IDisposable, IInnovatorDataSet
    {
        /// <summary>
        /// InitVariables refreshes the per-table fields below together; InnCurrentDataRow is null
        /// whenever the row must be read again.
        /// </summary>
        protected DataSet InnDataSet;
        protected DataTable InnDataTable;
        protected DataRowCollection InnDataRowCollection;
        protected DataColumnCollection InnDataColumnCollection;
        protected int InnCurrentRow;
        protected DataRow InnCurrentDataRow;
        protected int InnCurrentTable;

		/// <summary>
		/// This sets the table index to i and resets the row index to 0. NextRecordset therefore starts
		/// the next table at row 0. It throws if table i does not exist, including for
		/// an empty DataSet at construction.
		/// </summary>
		private void InitVariables(int i)
		{
            InnCurrentTable = i;
			this.InnCurrentRow = 0;
			this.InnCurrentDataRow = null;
			this.InnDataTable = this.InnDataSet.Tables[this.InnCurrentTable];
			this.InnDataRowCollection = this.InnDataTable.Rows;
			this.InnDataColumnCollection = this.InnDataTable.Columns;
		}

        public InnovatorDataSet(DataSet dataSet)
        {
			this.InnDataSet = dataSet;
            this.InitVariables(0);
        }

		public void WriteXml(Stream stream)
		{
			this.InnDataSet.WriteXml(stream);
		}

        /// <summary>
        /// Fetches and caches the row on the first access after a move. At or past Eof the row
        /// index is out of range for the collection, so every field read there throws; check Eof
        /// first.
        /// </summary>
        private DataRow GetCurrentDataRow()
        {
            if (this.InnCurrentDataRow == null)
                this.InnCurrentDataRow = this.InnDataRowCollection[this.InnCurrentRow];
            return this.InnCurrentDataRow;
        }

        public Array Fields
        {
            get
            {
                return (GetCurrentDataRow().ItemArray);
            }
        }

        public object this[int index]
        {
            get
            {
                return (GetCurrentDataRow()[index]);
            }
            set
            {
                GetCurrentDataRow()[index] = value;
            }
        }
		public object Value(int index)
		{
			return this[index];
		}
        public object this[string index]
        {
            get
            {
                return (GetCurrentDataRow()[index]);
            }
            set
            {
                GetCurrentDataRow()[index] = value;
            }
        }
		public object Value(string index)
		{
			return this[index];
		}

        /// <summary>
        /// A DBNull in the column is replaced by ifNullValue, and any other value, including an
        /// empty string, is returned as stored. Example: a NULL column read with ifNullValue ""
        /// returns "".
        /// </summary>
        public object this[int index, object ifNullValue]
        {
            get
            {
                DataRow inndatarow = GetCurrentDataRow();
                object untransValue = inndatarow[index];

                if (Information.IsDBNull(untransValue))
                {
                    return ifNullValue;
                }

                return (untransValue);
            }
        }
		public object Value(int index, object ifNullValue)
		{
			return this[index, ifNullValue];
		}

        public object this[string index, object ifNullValue]
        {
            get
            {
                DataRow inndatarow = this.GetCurrentDataRow();
                object untransValue = inndatarow[index];
                if (Information.IsDBNull(untransValue))
                {
                    return ifNullValue;
                }
                return untransValue;
            }
        }
		public object Value(string index, object ifNullValue)
		{
			return this[index, ifNullValue];
		}

        public bool Eof
        {
            get
            {
                if (this.InnCurrentRow >= this.InnDataRowCollection.Count)
                    return true;
                return false;
            }
        }

        /// <summary>
        /// Returns the index of the first column whose name matches, or -1 when the loop runs past
        /// the last column without a match. Example: with columns id and name, "name" gives 1 and
        /// "title" gives -1.
        /// </summary>
        public int GetOrdinal(string name)
        {
			int i = 0;
			for (i = 0; i <= this.InnDataColumnCollection.Count - 1; i++)
			{
				if (Operators.CompareString(this.InnDataColumnCollection[i].ColumnName, name, false) == 0)
				{
					break;
				}
			}
			if (i == this.InnDataColumnCollection.Count)
			{
				i = -1;
			}
			return i;
        }

        /// <summary>
        /// Matches on each column's Ordinal, so with columns id and name, GetName(1) returns
        /// "name". An ordinal with no column, such as -1 or 2, returns null instead of throwing.
        /// </summary>
        public string GetName(int ordinal)
        {
			int i = 0;
			for (i = 0; i <= this.InnDataColumnCollection.Count - 1; i++)
			{
				if (this.InnDataColumnCollection[i].Ordinal == ordinal)
				{
					break;
				}
			}
			if (i == this.InnDataColumnCollection.Count)
			{
				return null;
			}
			return this.InnDataColumnCollection[i].ColumnName;
        }

        public void MoveNext()
        {
        	this.InnCurrentRow++;
            this.InnCurrentDataRow = null;
        }
        
        public void NextRecordset()
        {
			// Throws when no table follows the current one.
			this.InitVariables(checked(this.InnCurrentTable + 1));
        }
        
        public void MoveFirst()
        {
			this.InnCurrentRow = 0;
			this.InnCurrentDataRow = null;
        }

		public bool IsNull(int index)
		{
			return this.GetCurrentDataRow().IsNull(index);
		}

        /// <summary>
        /// Unlike IsNull(int), checks Eof first and reports true there instead of throwing.
        /// </summary>
        public bool IsNull(string columnName)
        {
			if (this.Eof)
				return true;
			DataRow current = this.GetCurrentDataRow();
			return current.IsNull(columnName);
        }

        /// <summary>
        /// Obsolete starting from 9.2 SP3.
        /// </summary>
        [Obsolete("Obsolete starting from 9.2 SP3.")]
        public void Close()
        {
        	// Clear removes the rows from every table, so afterwards RowsNumber is 0 and Eof is
        	// true for the current table.
        	this.InnDataSet.Clear();
        }

		/// <summary>
		/// Counts the rows of the current table only, not across the whole DataSet.
		/// </summary>
		public int RowsNumber
		{
			get
			{
				if (this.InnDataRowCollection == null)
				{
					return 0;
				}
				return this.InnDataRowCollection.Count;
			}
		}

		public bool HasRows
		{
			get
			{
				return this.RowsNumber > 0;
			}
		}

        public int FieldCount
        {
            get
            {
                return this.InnDataColumnCollection.Count;
            }
        }

		/// <summary>
		/// Releases nothing here; the wrapped DataSet is not disposed by this class.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
		}

		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

    }
}
