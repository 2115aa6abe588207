/*
 * Serves as the abstract base for the server's database access. Subclasses supply connection and
 * transaction handling, dialect SQL fragments, DDL and metadata queries, and the CreateCommand
 * factory. The concrete members here are thin routers: the string-based select and execute calls
 * wrap text and parameters in a command from CreateCommand, then hand it to the command's
 * ExecuteReader or to the abstract ExecuteSQL. Secured selects bracket the query with
 * BeginExecuteAsSecuredUser and StopExecuteAsSecuredUser. The trailing helpers build parameter
 * names, an ID-table select and a row-limited query, adding to the caller's parameter collection.
 */
namespace Aras.Server.Core
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Data;
    using System.Data.SqlClient;
    using System.Diagnostics.CodeAnalysis;
    using System.Globalization;
    using System.Resources;
    using System.Xml;
	using Microsoft.VisualBasic;
	using Aras.VisualBasic.CompilerServices;

    public abstract class InnovatorDatabase : IDisposable, IInnovatorDatabase
    {
        private int _cmdTimeout = 3900;
        /// <summary>
        /// Subclasses fill the connection string, database name and connect type; only
        /// databaseConnectNd is set in this class, by the constructor.
        /// </summary>
        protected string connString;
        protected string databaseName;
        protected string databaseConnectType;
        protected XmlElement databaseConnectNd;
        protected bool isTransactionActive;
        /// <summary>
        /// Set by Dispose(bool) on its first call and never cleared afterwards.
        /// </summary>
        private bool _disposedValue;

        public abstract bool HasActiveTransaction { get; }
        public abstract ConnectionState ConnectionState { get; }
        internal abstract SqlConnection CurrentConnection { get; }
        internal abstract SqlTransaction CurrentTransaction { get; }

        public abstract void OpenConnection();
        public abstract void CloseConnection();
        public abstract void BeginTransaction();
        public abstract void BeginTransaction(IsolationLevel level);
        public abstract void CommitTransaction();
        public abstract void RollbackTransaction();
        public abstract void RollbackAndClose();

        /// <summary>
        /// Zero or negative values are ignored, and the previous timeout (3900 by default) is kept.
        /// </summary>
        public int CommandTimeout {
            get { return _cmdTimeout; }
            set { if (value > 0) _cmdTimeout = value; }
        }

        [Obsolete("Use ExecuteSelectCommand instead.")]
        public abstract InnovatorDataSet ExecuteSelect(string selectQuery);

        [Obsolete("Is not used in server core")]
        public abstract InnovatorDataSet CallSelect(string procName, ref Hashtable args);

        [Obsolete("Is not used in server core")]
        public abstract object CallSelectScalar(string procName, ref Hashtable args);

        [Obsolete("Use InsertOneRowParametrized instead.")]
        public abstract void InsertOneRow(string tableName, ref Hashtable hTable);
        
        [Obsolete("Do not use in server core")]
        public abstract string sqlCast(string data, string innovatorType);

        [Obsolete("Is not used in server core")]
        public abstract string[] ParseDBError(string errorDescription);

        [Obsolete("Do not use in server core. Should be here caz of using in pathces in build procedure.")]
        public abstract void AddColumn(string tableName, string columnName, string columnDefinition);

        [Obsolete("Do not use in server core. Use ExecuteUpdateCommand instead.")]
        public abstract void UpdateOneRow(string tableName, string whereCond, ref Hashtable hTable);

        /// <summary>
        /// The shorter overloads below pass sqlCount as an empty string.
        /// </summary>
        internal abstract InnovatorDataSet ExecutePageSelectByParams(string sql, int curPage, int pageSize, string orderBy, ref int itemCount, int maxRecords,
            InnovatorDBCommandParameterCollection dbParams, string sqlCount);

        /// <summary>
        /// Runs a built command and returns an int; every string overload of ExecuteSQL in this
        /// class ends here.
        /// </summary>
        internal abstract int ExecuteSQL(InnovatorDBCommand cmd);

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "DDL")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        public abstract bool ExecuteDDL(string sql, ref string rollbackSql);

        /// <summary>
        /// Acts as the single command factory: every string-based select and execute helper in this
        /// class builds its command here, with a null, empty or caller-supplied parameter
        /// collection.
        /// </summary>
        internal abstract InnovatorDBCommand CreateCommand(string cmdText, InnovatorDBCommandParameterCollection cmdParams);

        public abstract string GetTableName(string name);
        public abstract string GetTableName(ItemTypeInfo itemType);
        internal abstract string GetTableName(RelationshipTypeInfo relationshipType);
        
        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "sql")]
        public abstract string sqlNull();        
        
        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "sql")]
        public abstract string sqlNow();

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "sql")]
        public abstract string sqlSubstring();

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "sql")]
        public abstract string sqlLength();

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "sql")]
        public abstract string sqlStringPlus();

        /// <summary>
        /// This is the full form of the cast; the two-argument overload calls it with no length, an
        /// empty precision and no scale.
        /// </summary>
        internal abstract string sqlCast(string data, InnovatorDataType innovatorType, int? storedLength, string prec, int? scale);

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "sql")]
        public abstract string sqlSelectFromNothing();

        public abstract string ConvertDotNetDateToSqlDate(DateTime dt);
        /// <summary>
        /// The one-argument overload calls this with no length, an empty precision and no scale.
        /// </summary>
        internal abstract string GetSQLType(InnovatorDataType dataType, int? storedLength, string prec, int? scale);

        /// <summary>
        /// When Secure Md5 reading is enabled all SELECT queries are running under the user with 
        /// restricted rights. This disallows to query the Md5 field of tables.
        /// </summary>
        internal abstract void BeginExecuteAsSecuredUser();
        /// <summary>
        /// Must follow BeginExecuteAsSecuredUser; ExecuteSelectCommand pairs the two calls in
        /// try/finally.
        /// </summary>
        internal abstract void StopExecuteAsSecuredUser();

        internal abstract bool IsValidDbCollation(string collation);

        public abstract void CreateTable(string tableName);
        
        public abstract void RenameTable(string oldTableName, string newTableName);
        
        public abstract void DropTable(string tableName);
        
        public abstract void DropView(string viewName);

        internal abstract void AddColumn(string tableName, InnovatorDBColumn column);

        public abstract void RenameColumn(string tableName, string oldColumnName, string newColumnName);
        
        internal abstract void AlterColumn(string tableName, InnovatorDBColumn column);
        
        public abstract void DropColumn(string tableName, string columnName);

        public abstract void AddColumnConstraints(string tableName, string columnName, string defaultConstr);

        public abstract void DropColumnConstraints(string tableName, string columnName);

        public abstract string GetExistentIndexName(string tableName, string columnName);
        
        public abstract string GetNewIndexName();

        public abstract void AddIndex(string tableName, string columnName);

        public abstract void RemoveIndex(string tableName, string columnName);
        
        internal abstract void InsertOneRowParametrized(string tableName, InnovatorDBCommandParameterCollection cmdParamCollection);
        internal abstract void InsertOneRowParametrized(string tableName, InnovatorDBCommandParameterCollection cmdParamCollection, ExceptionNormalizer normalizer);

        public abstract bool TableExists(string tableName);
        public abstract bool ViewExists(string viewName);
        public abstract bool TableColumnExists(string tableName, string columnName);

        public abstract string GetNextSequenceValue(string criteriaColumn, string criteriaValue);

        public abstract string GetExistentPKName(string tableName);

        public abstract string GetNewPKName();

        public abstract string GetExistentUConstrName(string tableName);

        public abstract Collection<string> GetConstraintByTableAndColumn(string tableName, string columnName);


        public abstract Collection<string> GetIndexesByTableAndColumn(string tableName, string columnName);


        public abstract string GetNewUConstrName();


        public abstract string GetExistentFKName(string tableName, string columnName);

        public abstract string GetNewFKName();

        public abstract string GetExistentDefConstrName(string tableName, string columnName);

        internal abstract string GetColumnDefinition(InnovatorDBColumn column, ActionOnDbTableColumn action);

        /// <summary>
        /// Adds helper column to table, trigger to mantain unique constraint, grants write and read permission
        /// on the helper column. 
        /// </summary>
        /// <remarks>
        /// This call will not produce any changes while the column is already protected
        /// or does not required protection.
        /// </remarks>
        /// <param name="tableName">Table name in which column is updated</param>
        /// <param name="columnName">Unique constrained column name</param>
        internal abstract void AddMd5ColumnProtection(string tableName, string columnName);

        /// <summary>
        /// Removes helper column to table, trigger to mantain unique constraint, grants write and read permission
        /// on the helper column. 
        /// </summary>
        /// <param name="tableName">Table name in which column is updated</param>
        /// <param name="columnName">Unique constrained column name</param>
        internal abstract void RemoveMd5ColumnProtection(string tableName, string columnName);

        internal abstract void CreateUserDefinedDataType(string typeName, string sqlType, string allowNull);

        internal abstract void AlterUserDefinedDataType(string typeName, string sqlType, string allowNull);

        internal abstract void DropUserDefinedDataType(string typeName);

        internal abstract void DropUniquenessHelperFromUniqueConstraint(string tableName);
        
        internal abstract void AddUniquenessHelperFromUniqueConstraint(string tableName);

        internal abstract void AddVersionUniqueConstraint(string tableName);
        internal abstract void DropVersionUniqueConstraint (string tableName);

        public abstract string EngineEdition { get; }

        public abstract string DatabaseServerName { get; }

        /// <summary>
        /// Stores the connection element exactly as given; no null check is made here.
        /// </summary>
        protected InnovatorDatabase(XmlElement databaseConnectionXmlElement)
        {
            databaseConnectNd = databaseConnectionXmlElement;
        }

        /// <summary>
        /// Passes a new, empty parameter collection, which then reaches the abstract paging select
        /// along with an empty count query.
        /// </summary>
        [Obsolete("Is not used in server core")]
        public InnovatorDataSet ExecutePageSelect(string sql, int curPage, int pageSize, string orderBy, ref int itemCount, int maxRecords)
        {
            return ExecutePageSelectByParams(sql, curPage, pageSize, orderBy, ref itemCount, maxRecords, new InnovatorDBCommandParameterCollection());
        }

        /// <summary>
        /// Passes a null collection, so how a command behaves without parameters is decided by the
        /// subclass's CreateCommand.
        /// </summary>
        public InnovatorDataSet ExecuteSelectCommand(string cmdText)
        {
            return this.ExecuteSelectCommand(cmdText, null);
        }

        public InnovatorDataSet ExecuteSelectCommand(string cmdText, InnovatorDBCommandParameterCollection cmdParameterCollection)
        {
            return ExecuteSelectCommand(CreateCommand(cmdText, cmdParameterCollection));
        }

        /// <summary>
        /// Builds the command with an empty collection, then replaces Parameters with the caller's
        /// collection, which may be null. For Md5ReadEnabled, the secured-user switch is turned on
        /// before the query, and the finally block reaches StopExecuteAsSecuredUser even when the
        /// query throws. Other levels run the query directly.
        /// </summary>
        internal InnovatorDataSet ExecuteSelectCommand(string cmdText, InnovatorDBCommandParameterCollection cmdParameterCollection, DbAccessSecurityLevel securityLevel)
        {
            InnovatorDBCommand cmd = CreateCommand(cmdText);
            cmd.Parameters = cmdParameterCollection;

            try
            {
                if (securityLevel == DbAccessSecurityLevel.Md5ReadEnabled)
                {
                    BeginExecuteAsSecuredUser();
                }

                return ExecuteSelectCommand(cmd);
            }
            finally
            {
                if (securityLevel == DbAccessSecurityLevel.Md5ReadEnabled)
                {
                    StopExecuteAsSecuredUser();
                }
            }
        }


        [SuppressMessage("Microsoft.Performance", "CA1811")]
        internal InnovatorDataSet REG_000583_WorkAround(string sql)
        {
            // Runs the given sql with no parameters under Md5ReadEnabled, so the secured-user
            // switch brackets the query.
            return ExecuteSelectCommand(sql, new InnovatorDBCommandParameterCollection(), DbAccessSecurityLevel.Md5ReadEnabled);
        }

        /// <summary>
        /// Is static and works on any command object; the result is whatever that command's
        /// ExecuteReader returns.
        /// </summary>
        internal static InnovatorDataSet ExecuteSelectCommand(InnovatorDBCommand cmd)
        {
            return cmd.ExecuteReader();
        }

        internal InnovatorDataSet ExecutePageSelectByParams(string sql, int curPage, int pageSize, string orderBy, ref int itemCount, int maxRecords, InnovatorDBCommandParameterCollection dbParams)
        {
            return ExecutePageSelectByParams(sql, curPage, pageSize, orderBy, ref itemCount, maxRecords, dbParams, "");
        }

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "SQL")]
        public int ExecuteSQL(string sql)
        {
            InnovatorDBCommandParameterCollection cmdParams = null;
            return ExecuteSQL(sql, cmdParams);
        }

        public int ExecuteSQL(string cmdText, InnovatorDBCommandParameterCollection cmdParameterCollection)
        {
            InnovatorDBCommand cmd = CreateCommand(cmdText, cmdParameterCollection);

            return ExecuteSQL(cmd);
        }

        /// <summary>
        /// Translates only DBUniqueConstraintViolationException, by throwing the exception the
        /// normalizer returns. Other exceptions pass through unchanged, and the row-count result is
        /// dropped.
        /// </summary>
        internal void ExecuteSQL(string sql, InnovatorDBCommandParameterCollection cmdParams, ExceptionNormalizer normalizer)
        {
            try
            {
                ExecuteSQL(sql, cmdParams);
            }
            catch (DBUniqueConstraintViolationException Mex)
            {
                throw normalizer.GetValidException(Mex);
            }
        }

        internal InnovatorDBCommand CreateCommand(string cmdText)
        {
            return  CreateCommand(cmdText, new InnovatorDBCommandParameterCollection());
        }

        /// <summary>
        /// Wraps one parameter in a fresh collection so that callers with a single value need not
        /// build one.
        /// </summary>
        internal InnovatorDBCommand CreateCommand(string cmdText, InnovatorDBCommandParameter cmdParam)
        {
            InnovatorDBCommandParameterCollection cmdParams = new InnovatorDBCommandParameterCollection();
            cmdParams.Add(cmdParam);

            return CreateCommand(cmdText, cmdParams);
        }


        internal virtual string sqlCast(string data, InnovatorDataType innovatorType)
        {
          return this.sqlCast(data, innovatorType, null, string.Empty, null);
        }

        /// <summary>
        /// The base class returns an empty prefix, and subclasses can override this virtual method
        /// to qualify object names.
        /// </summary>
        public virtual string GetDBObjectOwnerPrefix()
        {
                return String.Empty;
        }

        internal virtual string GetSQLType(InnovatorDataType dataType)
        {
            return this.GetSQLType(dataType, null, string.Empty, null);
        }


        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
        public bool IsIdListStandard(ref string idsList, string dbCmdParameterName, ref string selectWithParameterName)
        {
            // Refuses null or empty input, and lists already written as a SELECT in any letter
            // case, before any splitting happens.
            if (string.IsNullOrEmpty(idsList) || idsList.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase)) { return false; }
            // Splits on commas, so for "A,B" the array holds "A" and "B"; the validity rule itself
            // lives in Utilities.IsIdListStandard.
            IList<string> idsArr = idsList.Split(Convert.ToChar(",", CultureInfo.InvariantCulture));

            if (!Utilities.IsIdListStandard(idsArr)) { return false; }

            // Rejoins the array into idsList, so the ref string reflects the array as it stands
            // after validation. selectWithParameterName is set only when the list passes.
            idsList = string.Join(",", idsArr);
            selectWithParameterName = GetSelectWithParam(dbCmdParameterName);
            return true;
        }

        /// <summary>
        /// Unlike the instance overload, sets selectWithParameterName before validating, so the ref
        /// value changes even when the list is rejected.
        /// </summary>
        internal static bool IsIdListStandard(IList<string> idsList, string dbCmdParameterName, ref string selectWithParameterName)
        {
            selectWithParameterName = GetSelectWithParam(dbCmdParameterName);
            return Utilities.IsIdListStandard(idsList);
        }

        private static string GetSelectWithParam(string dbCmdParameterName)
        {
            return "SELECT [ID] " + "\r\n" +
                   "FROM   [innovator].[GenerateTableOfIDs]( " + dbCmdParameterName + " ) ";
        }

        public string GetUniqueParameterName(string tableName, string propName, InnovatorDBCommandParameterCollection dbParameters)
        {
            string paramNum = string.Empty;
            if (dbParameters != null)
                paramNum = dbParameters.Count.ToString(CultureInfo.InvariantCulture);
            if (!String.IsNullOrEmpty(tableName))
            {
                tableName = tableName.Replace("[", "").Replace("]", "");
            }

            return "@" + tableName + "_" + propName + "_" + paramNum;
        }

        internal virtual string LimitSelectRows(string sql2Limit, int maxRecords, InnovatorDBCommandParameterCollection dbParams)
        {
            string paramName = GetUniqueParameterName("PageSize", "page_size", dbParams);
            dbParams.Add(paramName, InnovatorDataType.integer_, maxRecords);
            return string.Format(CultureInfo.InvariantCulture, "SET ROWCOUNT {0}{1}{2}{1} SET ROWCOUNT 0", paramName, "\r\n", sql2Limit);
        }


        // IDisposable
        protected virtual void Dispose(bool disposing)
        {
            // Releases nothing in the base class; it only records that disposal happened.
            if (!_disposedValue)
            {
                   
            }
            _disposedValue = true;
        }

        #region IDisposable Support
        public void Dispose()
        {
            // Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
