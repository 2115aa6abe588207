/*
 * Runs commands against SQL Server through a SqlCommand obtained from InnovatorSQLServerDatabase.
 * Before each execution, the generic Parameters collection is copied into the SqlCommand's
 * parameters. The command is then either filled into a DataSet through a SqlDataAdapter or run as
 * a non-query.
 */
namespace Aras.Server.Core
{
    using System;
    using System.Data;
    using System.Data.SqlClient;
    using System.Data.Common;

    internal class InnovatorSQLServerDbCommand : InnovatorDBCommand
    {
        private SqlCommand _sqlCmd;
        
        internal SqlCommand SqlCommand
        {
            get { return _sqlCmd; }
        }

        internal InnovatorSQLServerDbCommand(string cmdText, InnovatorSQLServerDatabase dbConnection)
        {
            _sqlCmd = dbConnection.CreateSqlCommand(cmdText, CommandType.Text);
        }

        internal override InnovatorDataSet ExecuteReader()
        {
            // A start of 0 and a max of 0 take the ranged Fill path; for DataAdapter.Fill, a
            // maxRecords of 0 means all rows, so the whole result is read.
            return new InnovatorDataSet(ExecuteReaderNative(0, 0));
        }

        internal void Prepare()
        {
            if (_sqlCmd != null)
            {
                _sqlCmd.Prepare();
            }
        }

        /// <summary>
        /// Either argument below 0 selects the plain Fill. On success the DataSet passes to the
        /// caller, who then owns it. ds is nulled so that the finally block disposes it only when
        /// Fill throws.
        /// </summary>
        internal DataSet ExecuteReaderNative(int startRecord, int maxRecords)
        {
            PrepareParameters();

            DataSet dataSet = null;
            using (SqlDataAdapter sqlAdapter = new SqlDataAdapter(_sqlCmd))
            {
                DataSet ds = InnovatorSQLServerDatabase.CreateDataSet();
                try
                {
                    if (startRecord > -1 && maxRecords > -1)
                    {
                        sqlAdapter.Fill(ds, startRecord, maxRecords, "unexisting_table_name");
                    }
                    else
                    {
                        sqlAdapter.Fill(ds);
                    }
                    dataSet = ds;
                    ds = null;
                }
                finally
                {
                    if (ds != null)
                    {
                        ds.Dispose();
                    }
                }
            }
            return dataSet;
        }

        /// <summary>
        /// Returns ExecuteNonQuery's count of affected rows, after the same parameter rebuild as
        /// the reader path.
        /// </summary>
        internal override int ExecuteUpdater()
        {
            PrepareParameters();

            return _sqlCmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Clears and rebuilds the SqlCommand parameters from Parameters on every call, so a reused
        /// command sends the current values. With a null or empty collection, the existing
        /// SqlCommand parameters are left untouched.
        /// </summary>
        private void PrepareParameters()
        {
            if (Parameters != null && Parameters.Count > 0)
            {
                _sqlCmd.Parameters.Clear();
                int sz = 0;
                InnovatorDBCommandParameter iParam = null;
                Object value = null;

                for (int i = 0; i <= (Parameters.Count - 1); i++)
                {
                    iParam = Parameters[i];
                    value = iParam.Value;
                    // A null Value becomes DBNull.Value, because ADO.NET treats a null parameter
                    // value as not supplied rather than as SQL NULL.
                    if (value == null) { value = DBNull.Value; }
                    // Undefined types let AddWithValue infer the SQL type from the value.
                    // Otherwise, a size of -1 from GetSqlDbTypeSize means the parameter is added
                    // without a size.
                    if (iParam.DataType == InnovatorDataType.undefined)
                    {
                        _sqlCmd.Parameters.AddWithValue(iParam.Name, value);
                    }
                    else
                    {
                        sz = InnovatorSQLServerDatabase.GetSqlDbTypeSize(iParam.DataType);
                        if (sz > -1)
                        {
                            _sqlCmd.Parameters.Add(iParam.Name,
                                                   InnovatorSQLServerDatabase.GetSqlDbType(iParam.DataType),
                                                   sz).Value = value;
                        }
                        else
                        {
                            _sqlCmd.Parameters.Add(iParam.Name,
                                                   InnovatorSQLServerDatabase.GetSqlDbType(iParam.DataType)).Value = value;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Disposes the SqlCommand once and nulls it, so a second Dispose call does nothing.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_sqlCmd != null)
                {
                    _sqlCmd.Dispose();
                    _sqlCmd = null;
                }
            }
        }
    }
}
