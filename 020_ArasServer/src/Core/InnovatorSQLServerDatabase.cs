/*
 * Implements the SQL Server side of the database layer on top of System.Data.SqlClient. The
 * constructor turns a configuration XML element into a connection string and an isolation level.
 * OpenConnection opens one SqlConnection, switches it to the database user named in its statement
 * with EXECUTE AS ... WITH COOKIE, and keeps the cookie in _connectionKey.
 * BeginExecuteAsSecuredUser reverts to the login with that cookie and StopExecuteAsSecuredUser
 * impersonates again with a fresh cookie, so the two must be called as a pair; CloseConnection
 * reverts before closing. Every SqlCommand built through CreateSqlCommand is bound to the shared
 * _connection and the current _transaction, which the transaction methods manage together with the
 * inherited isTransactionActive flag. Most table, column and index helpers check the catalog first
 * and return silently when there is nothing to do; new constraint and index names come from
 * GetNextSequenceValue, which increments a sequence row on its own connection.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using Microsoft.VisualBasic;
using System.Collections;
using System.Text;
using Aras.VisualBasic.CompilerServices;
using System.Text.RegularExpressions;
using System.Collections.ObjectModel;
using System.IO;
using System.Reflection;
using System.Globalization;

namespace Aras.Server.Core
{
    /// <summary>
    /// Derives from InnovatorDatabase and overrides its members with SQL Server syntax and catalog
    /// queries; the attribute only silences the casing rule for the SQL acronym in the class name.
    /// </summary>
    [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "SQL")]
    public class InnovatorSQLServerDatabase : InnovatorDatabase
    {
        /// <summary>
        /// Varbinary cookie returned by EXECUTE AS ... WITH COOKIE. REVERT WITH COOKIE needs this
        /// exact value, so it is replaced whenever OpenConnection or StopExecuteAsSecuredUser
        /// impersonates and is read by CloseConnection and BeginExecuteAsSecuredUser. It stays null
        /// until the first impersonation that returns a row.
        /// </summary>
        private object _connectionKey;
        /// <summary>
        /// The single connection shared by every command of this instance; null until
        /// OpenConnection and set back to null by Dispose(true). CreateSqlCommand and
        /// CurrentConnection hand it out without checking its state.
        /// </summary>
        private SqlConnection _connection;
        /// <summary>
        /// Transaction from the latest BeginTransaction call. CreateSqlCommand attaches it to each
        /// new command; CommitTransaction and RollbackTransaction use it but do not reset the
        /// field.
        /// </summary>
        private SqlTransaction _transaction;
        /// <summary>
        /// Isolation level for BeginTransaction() without an argument; the constructor allows only
        /// ReadCommitted or Snapshot and defaults to ReadCommitted.
        /// </summary>
        private IsolationLevel _isolationLevel;
        /// <summary>
        /// SqlException.Number for a duplicate key rejected by a PRIMARY KEY or UNIQUE constraint.
        /// Both constraint kinds share this number, so ExecuteSQL(InnovatorDBCommand), InsertOneRow
        /// and UpdateOneRow search the message text to tell them apart.
        /// </summary>
        private const int ViolationOfSomeConstraintCannotInsertDuplicate = 2627;
		
		/// <summary>
		/// Regular expression that will be used in ExecutePageSelectByParams method to 
		/// check whether SET ROWCOUNT is specified in the query.
		/// </summary>
		internal static readonly Regex TopSpecifiedRegEx = new Regex("^[ ]*(SET)[ ]*(ROWCOUNT)[ ]*", RegexOptions.IgnoreCase);

        #region [CODE]	

        /// <summary>
        /// The base constructor receives the element before the null check below. Connection
        /// details come from attributes: an explicit connectionString attribute takes priority over
        /// the database, server and uid attributes, and a timeout of 300 seconds is used when
        /// connect_timeout is empty.
        /// </summary>
        public InnovatorSQLServerDatabase(System.Xml.XmlElement dbConnectionXmlElement) : base(dbConnectionXmlElement)
        {
            if (dbConnectionXmlElement == null)
            {
                throw new System.ArgumentNullException("dbConnectionXmlElement");
            }
            //get require parameters of connection from dbConnectionXmlElement
            string databaseName = dbConnectionXmlElement.GetAttribute("database");
            this.databaseName = databaseName;
            string dbServer = dbConnectionXmlElement.GetAttribute("server");
            string dbUid = dbConnectionXmlElement.GetAttribute("uid");
			// The password comes from DBUTIL1.getpwd with the whole element and is used only when
			// the connection string is assembled from parts below.
			string dbPwd =  DBUTIL1.getpwd(dbConnectionXmlElement);
            // The dbType attribute is kept in the inherited databaseConnectType field; nothing
            // else in this class reads it.
            this.databaseConnectType = dbConnectionXmlElement.GetAttribute("dbType");
            string dbTimeout = dbConnectionXmlElement.GetAttribute("connect_timeout");
            //set default timeout if connect_timeout is empty
            if (Operators.CompareString(dbTimeout, "", false) == 0)
            {
                // SqlClient reads Connect Timeout in seconds, so an empty attribute means 300
                // seconds; any other value is copied as written.
                dbTimeout = "300";
            }
            //if connectionString parameter is setted or not
            if ((Operators.CompareString(dbConnectionXmlElement.GetAttribute("connectionString"), "", false) != 0))
            {
                // A complete connection string from the configuration is used verbatim, apart from
                // the timeout that may be appended below.
                this.connString = dbConnectionXmlElement.GetAttribute("connectionString");
                //set connection timeout
                if ((this.connString.IndexOf("Connect Timeout", StringComparison.Ordinal) == -1))
                {
                    // Example: "Server=db1;Database=main" with an empty connect_timeout becomes
                    // "Server=db1;Database=main;Connect Timeout=300".
                    this.connString = this.connString + ";Connect Timeout=" + dbTimeout;
                }
            }
            else
            {
                //create connection string
                this.connString = ("database=" + databaseName + ";server=" + dbServer + ";user=" + dbUid + ";password=" + dbPwd + ";Connect Timeout=" + dbTimeout);
            }
            //Get from the configuration the isolation level for the transactions.

            string isolationParam = dbConnectionXmlElement.GetAttribute("isolation_level");
            // An absent or empty isolation_level attribute falls through to the ReadCommitted
            // default in the else branch.
            if (!string.IsNullOrEmpty(isolationParam))
            {
                try
                {
                    // Enum.Parse is told to ignore case, so "snapshot" and "ReadCommitted" both
                    // parse; the result goes through Conversions.ToInteger and back to
                    // IsolationLevel before the range check below.
                    _isolationLevel = (IsolationLevel)(Conversions.ToInteger(Enum.Parse(typeof(IsolationLevel), isolationParam, true)));
                }
                catch (ArgumentException exception)
                {
                    // A name that is not an IsolationLevel member makes Enum.Parse throw
                    // ArgumentException, which is rethrown as InvalidIsolationLevelException with
                    // the original as inner exception.
                    throw new InvalidIsolationLevelException(My.Resources.Core.InvalidIsolationLevelExceptionMessage, exception);
                }

                // Only two levels may be configured: "Serializable", for example, parses but is
                // rejected here. BeginTransaction(IsolationLevel) itself does no such check, which
                // is how GetNextSequenceValue gets a Serializable transaction.
                if (_isolationLevel != IsolationLevel.ReadCommitted && _isolationLevel != IsolationLevel.Snapshot)
                {
                    throw new InvalidIsolationLevelException(My.Resources.Core.InvalidIsolationLevelExceptionMessage);
                }
            }
            else
            {
                _isolationLevel = IsolationLevel.ReadCommitted;
            }
        }

        /// <summary>
        /// Creates a new SqlConnection from connString on each call and replaces the _connection
        /// reference. After opening, it impersonates the database user named in the statement and
        /// keeps the cookie, so later statements on this connection run as that user until
        /// BeginExecuteAsSecuredUser reverts.
        /// </summary>
        public override void OpenConnection()
        {
            try
            {
                this._connection = new SqlConnection(this.connString);
                this._connection.Open();
                // The trailing comment is part of the SQL text sent to the server; the single row
                // returned carries the cookie in column val.
                InnovatorDataSet dataset = this.ExecuteSelectCommand("DECLARE @cookie varbinary(100) EXECUTE AS User='aras_innovator' WITH COOKIE INTO @cookie SELECT @cookie as val /*OpenConnection marker*/");
                // If no row comes back, _connectionKey keeps its previous value.
                if (!dataset.Eof)
                {
                    this._connectionKey = dataset["val"];
                }
            }
            catch (Exception ex)
            {
                // Only the exact, case-sensitive attribute value "true" rethrows the original
                // exception with its stack; any other value wraps it in InnovatorDatabaseException
                // with the same message.
                if ((Operators.CompareString(this.databaseConnectNd.GetAttribute("debug"), "true", false) == 0))
                {
                    throw;
                }
                else
                {
                    throw new InnovatorDatabaseException(ex.Message, ex);
                }
            }
            //if connection is not established - error
            if (this._connection.State != System.Data.ConnectionState.Open)
            {
                // Reached only when Open did not throw but the state is still not Open.
                throw new InnovatorDatabaseException("ADO.Net - Connection with InnovatorServer cannot be created. Check config file.");
            }
        }

        /// <summary>
        /// REVERT WITH COOKIE can only run on the session that made the EXECUTE AS, so it happens
        /// before Close. A null or already closed connection is skipped, yet isTransactionActive is
        /// cleared in every case that does not throw.
        /// </summary>
        public override void CloseConnection()
        {
            try
            {
                if (this._connection != null && this._connection.State != System.Data.ConnectionState.Closed)
                {
                    // A new SqlParameter is built for each call because one SqlParameter cannot
                    // belong to two parameter collections; its varbinary(100) size matches the
                    // @cookie variable declared in OpenConnection.
                    ExecuteSQL("REVERT WITH COOKIE=@key;", new SqlParameter[] { new SqlParameter("@key", SqlDbType.VarBinary, 100) {Value = this._connectionKey} });
                    this._connection.Close();
                }
                this.isTransactionActive = false;
            }
            catch (Exception ex)
            {
                // Error handling follows OpenConnection: the debug attribute decides between
                // rethrowing and wrapping.
                if ((Operators.CompareString(this.databaseConnectNd.GetAttribute("debug"), "true", false) == 0))
                {
                    throw;
                }
                else
                {
                    throw new InnovatorDatabaseException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Uses the isolation level fixed by the constructor.
        /// </summary>
        public override void BeginTransaction()
        {
            this.BeginTransaction(this._isolationLevel);
        }

        /// <summary>
        /// Starts a transaction on the open connection at whatever level the caller passes; a null
        /// connection or a transaction that is already pending surfaces as
        /// InnovatorDatabaseException carrying the underlying message.
        /// </summary>
        public override void BeginTransaction(IsolationLevel level)
        {
            try
            {
                // The field is overwritten, so only the newest transaction is reachable through
                // _transaction.
                this._transaction = this._connection.BeginTransaction(level);
                this.isTransactionActive = true;
            }
            catch (Exception ex)
            {
                throw new InnovatorDatabaseException(ex.Message, ex);
            }
        }

        /// <summary>
        /// Builds the SQL Server command wrapper, assigns the caller's parameters and prepares it.
        /// The local is set to null before returning, so the finally block disposes the command
        /// only when the constructor, the parameter assignment or Prepare threw; on success the
        /// caller owns the command and must dispose it.
        /// </summary>
        internal override InnovatorDBCommand CreateCommand(string cmdText, InnovatorDBCommandParameterCollection cmdParams)
        {
            InnovatorSQLServerDbCommand dbCommand = null;
            try
            {
                dbCommand = new InnovatorSQLServerDbCommand(cmdText, this);
                dbCommand.Parameters = cmdParams;
                dbCommand.Prepare();
                InnovatorSQLServerDbCommand downCastedObj = dbCommand;
                dbCommand = null;
                return downCastedObj;
            }
            finally
            {
                if (dbCommand != null)
                {
                    dbCommand.Dispose();
                }
            }
        }

        /// <summary>
        /// Same hand-over pattern: the DataSet is disposed here only if setting Locale fails.
        /// InvariantCulture keeps the DataSet's string comparisons and formatting independent of
        /// the server's culture settings.
        /// </summary>
        internal static DataSet CreateDataSet()
        {
            DataSet ds = null;
            try
            {
                ds = new DataSet();
                ds.Locale = System.Globalization.CultureInfo.InvariantCulture;
                DataSet downCastedObj = ds;
                ds = null;
                return downCastedObj;
            }
            finally
            {
                if (ds != null)
                {
                    ds.Dispose();
                }
            }
        }

        /// <summary>
        /// Ensures the internal SQL modules exist. The protected schema script runs between
        /// BeginExecuteAsSecuredUser and StopExecuteAsSecuredUser, that is, under the login rather
        /// than the impersonated user, and the finally block restores impersonation even if the
        /// script fails. Four module names are then qualified with the default schema, looked up
        /// with OBJECT_ID in one query, and each missing one is created from its embedded resource.
        /// Existing modules are never replaced, even if their resource text differs.
        /// </summary>
        internal void RebuildInnovatorDbFunctionsIfNeed()
        {
            this.BeginExecuteAsSecuredUser();
            try
            {
                this.ExecuteSQL(GetSqlModuleBodyFromResources("CreateProtectedSchemaAndVariableTable"));
            }
            finally
            {
                this.StopExecuteAsSecuredUser();
            }
            // Runs after impersonation is restored, so SESSION_USER is the impersonated user and
            // its default schema qualifies the names; schema "s1" gives "s1.GetPermissions".
            string schemaName = this.GetDefaultSchemaName();
            string perfFullName = schemaName + ".GetPermissions";
            string getDiscoversPermissionName = schemaName + ".GetDiscoverPermissions";
            string generateTableOfIDsFullName = schemaName + ".GenerateTableOfIDs";
            string generateTableOfValuesFullName = schemaName + ".GenerateTableOfValues";
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@getPermsFunc", InnovatorDataType.string_, perfFullName);
            p1.Add("@getDiscoverPerms", InnovatorDataType.string_, getDiscoversPermissionName);
            p1.Add("@generateTableOfIds", InnovatorDataType.string_, generateTableOfIDsFullName);
            p1.Add("@generateTableOfVals", InnovatorDataType.string_, generateTableOfValuesFullName);
            // OBJECT_ID yields NULL for a module that does not exist; each of the four columns is
            // read with an empty-string default below.
            const string selectSql = "SELECT Object_id(@getPermsFunc)        AS [ID1], \r\n       Object_id(@getDiscoverPerms)    AS [ID2], \r\n       Object_id(@generateTableOfIds)  AS [ID3], \r\n       Object_id(@generateTableOfVals) AS [ID4] ";
            InnovatorDataSet ds = this.ExecuteSelectCommand(selectSql, p1);
            string procObjId = "";
            string procName = "";
            string procFullName = "";
            // The loop only pairs each column with its resource name and qualified name; positions
            // 1 to 4 must match the order of ID1 to ID4 in the query.
            for (int i = 1; i <= 4; i++)
            {
                if (i == 1)
                {
                    procObjId = Conversions.ToString(ds["ID1", ""]);
                    procName = "GetPermissions";
                    procFullName = perfFullName;
                }
                else if (i == 2)
                {
                    procObjId = Conversions.ToString(ds["ID2", ""]);
                    procName = "GetDiscoverPermissions";
                    procFullName = getDiscoversPermissionName;
                }
                else if (i == 3)
                {
                    procObjId = Conversions.ToString(ds["ID3", ""]);
                    procName = "GenerateTableOfIDs";
                    procFullName = generateTableOfIDsFullName;
                }
                else if (i == 4)
                {
                    procObjId = Conversions.ToString(ds["ID4", ""]);
                    procName = "GenerateTableOfValues";
                    procFullName = generateTableOfValuesFullName;
                }

                // An empty id means the module is absent, so its body is loaded, the placeholders
                // are filled in with the qualified name and the statement is executed.
                if (string.IsNullOrEmpty(procObjId))
                {
                    string sqlText = GetSqlModuleBodyFromResources(procName);
                    this.ExecuteSQL(ReplaceVariablesInSqlFunction(procFullName, sqlText));
                }
            }
        }

        /// <summary>
        /// Reads the default schema of the current session user from sys.database_principals; the
        /// empty-string default is returned when no value comes back.
        /// </summary>
        private string GetDefaultSchemaName()
        {
            const string SELECT_SQL = "SELECT pr.DEFAULT_SCHEMA_NAME \r\nFROM   sys.database_principals AS pr \r\nWHERE  pr.[NAME] = SESSION_USER ";
            InnovatorDataSet ds = this.ExecuteSelectCommand(SELECT_SQL);
            return Conversions.ToString(ds["DEFAULT_SCHEMA_NAME", ""]);
        }

        /// <summary>
        /// Fills placeholders in a module body: the qualified function name, and three table names
        /// turned into bracketed, upper-cased identifiers, so "$ACCESS$" becomes "[ACCESS]";
        /// "$can_get$" is replaced with the literal text 9. Because of the underscore, "$IDENTITY$"
        /// does not occur inside "$TEAM_IDENTITY$", so the order of those two replacements does not
        /// change the result.
        /// </summary>
        internal static string ReplaceVariablesInSqlFunction(string functionName, string functionBody)
        {
            functionBody = functionBody.Replace("$can_get$", "9");
            functionBody = functionBody.Replace("$full_function_name$", functionName);
            functionBody = functionBody.Replace("$ACCESS$", GetSafeDbObjectName("ACCESS"));
            functionBody = functionBody.Replace("$IDENTITY$", GetSafeDbObjectName("IDENTITY"));
            functionBody = functionBody.Replace("$TEAM_IDENTITY$", GetSafeDbObjectName("TEAM_IDENTITY"));
            return functionBody;
        }

        /// <summary>
        /// Maps one of five module names to a manifest resource of the executing assembly and
        /// returns its whole text. The comparisons are ordinal and case-sensitive, so
        /// "getpermissions" is not recognised and leaves resourceName empty.
        /// </summary>
        internal static string GetSqlModuleBodyFromResources(string sqlModuleName)
        {
            string resourceName = "";
            if ((sqlModuleName == "CreateProtectedSchemaAndVariableTable"))
            {
                resourceName = "InternalSqlModules.CreateProtectedSchemaAndVariableTable.sql";
            }
            else if ((Operators.CompareString(sqlModuleName, "GetPermissions", false) == 0))
            {
                resourceName = "InternalSqlModules.getPermissionsEx.sql";
            }
            else if ((Operators.CompareString(sqlModuleName, "GetDiscoverPermissions", false) == 0))
            {
                resourceName = "InternalSqlModules.GetDiscoverPermissions.sql";
            }
            else if ((Operators.CompareString(sqlModuleName, "GenerateTableOfIDs", false) == 0))
            {
                resourceName = "InternalSqlModules.generateTableOfIDs.sql";
            }
            else if ((Operators.CompareString(sqlModuleName, "GenerateTableOfValues", false) == 0))
            {
                resourceName = "InternalSqlModules.generateTableOfValues.sql";
            }
            Assembly assembly = Assembly.GetExecutingAssembly();
            string result = null;
            Stream stream = assembly.GetManifestResourceStream(resourceName);
            try
            {
                StreamReader reader = new StreamReader(stream);
                try
                {
                    // The reader now owns the stream and closes it when disposed, so the local is
                    // cleared to keep the outer finally from disposing it again; if the
                    // StreamReader constructor throws, the outer finally still disposes the
                    // stream.
                    stream = null;
                    result = reader.ReadToEnd();
                }
                finally
                {
                    if (reader != null)
                    {
                        reader.Dispose();
                    }
                }
            }
            finally
            {
                if (stream != null)
                {
                    stream.Dispose();
                }
            }
            return result;
        }

        /// <summary>
        /// Cached SERVERPROPERTY values: null means not fetched yet. GetServerProperty turns a
        /// missing value into an empty string, so an empty answer is cached and not queried again.
        /// </summary>
        private string _instanceName;
        private string InstanceName
        {
            get
            {
                if (this._instanceName == null)
                {
                    this._instanceName = this.GetServerProperty("InstanceName");
                }
                return this._instanceName;
            }
        }

        private string _computerNamePhysicalNetBios;
        private string ComputerNamePhysicalNetBios
        {
            get
            {
                if ((this._computerNamePhysicalNetBios == null))
                {
                    this._computerNamePhysicalNetBios = this.GetServerProperty("ComputerNamePhysicalNetBIOS");
                }
                return this._computerNamePhysicalNetBios;
            }
        }

        private string _engineEdition;
        /// <summary>
        /// Cached like the other server properties and returned as the string form of
        /// SERVERPROPERTY('EngineEdition').
        /// </summary>
        public override string EngineEdition
        {
            get
            {
                if ((this._engineEdition == null))
                {
                    this._engineEdition = this.GetServerProperty("EngineEdition");
                }
                return this._engineEdition;
            }
        }

        private string _databaseServerName;
        /// <summary>
        /// Builds "machine\instance" for a named instance and just the machine name when
        /// InstanceName is empty; NetBIOS name DBHOST with instance PROD gives DBHOST\PROD. The
        /// result is cached after the first call.
        /// </summary>
        public override string DatabaseServerName
        {
            get
            {
                if ((this._databaseServerName == null))
                {
                    this._databaseServerName = this.InstanceName;
                    if (String.IsNullOrEmpty(this._databaseServerName))
                    {
                        this._databaseServerName = this.ComputerNamePhysicalNetBios;
                    }
                    else
                    {
                        this._databaseServerName = this.ComputerNamePhysicalNetBios + "\\" + this._databaseServerName;
                    }
                }
                return this._databaseServerName;
            }
        }

        /// <summary>
        /// The property name is placed in the SQL text both as the SERVERPROPERTY argument and as
        /// the column alias, then read back by that alias; the callers here pass only fixed
        /// literals.
        /// </summary>
        private string GetServerProperty(string propertyName)
        {
            InnovatorDataSet ds = this.ExecuteSelectCommand("SELECT Serverproperty('" + propertyName + "') AS '" + propertyName + "'");
            return Conversions.ToString(ds[propertyName, ""]);
        }

        /// <summary>
        /// Commits when a transaction was begun and clears isTransactionActive even when there was
        /// none. _transaction keeps pointing at the finished transaction.
        /// </summary>
        public override void CommitTransaction()
        {
            try
            {
                if ((this._transaction != null))
                {
                    this._transaction.Commit();
                }
                this.isTransactionActive = false;
            }
            catch (Exception ex)
            {
                throw new InnovatorDatabaseException(ex.Message, ex);
            }
        }

        /// <summary>
        /// Each raw command is bound to the shared connection, the current transaction (null when
        /// none was begun) and the inherited CommandTimeout. The command is disposed here only if a
        /// property setter throws; otherwise the caller owns it.
        /// </summary>
        internal SqlCommand CreateSqlCommand(string cmdText, System.Data.CommandType commandType)
        {
            SqlCommand cmd = null;
            try
            {
                cmd = new SqlCommand(cmdText, this._connection, this._transaction);
                cmd.CommandTimeout = this.CommandTimeout;
                cmd.CommandType = commandType;
                SqlCommand downCastedObj = cmd;
                cmd = null;
                return downCastedObj;
            }
            finally
            {
                if (cmd != null)
                {
                    cmd.Dispose();
                }
            }
        }

        /// <summary>
        /// Rolls back only when the flag says a transaction is active and one exists, so a second
        /// call, or a call after CommitTransaction, does nothing. The flag is cleared only after a
        /// successful rollback.
        /// </summary>
        public override void RollbackTransaction()
        {
            try
            {
                if (this.isTransactionActive && _transaction != null)
                {
                    this._transaction.Rollback();
                    this.isTransactionActive = false;
                }
            }
            catch (Exception ex)
            {
                throw new InnovatorDatabaseException(ex.Message, ex);
            }
        }

        /// <summary>
        /// Nothing happens for a missing or closed connection; otherwise the rollback has to run
        /// while the connection is still open, and CloseConnection then reverts the impersonation
        /// and closes.
        /// </summary>
        public override void RollbackAndClose()
        {
            if (this._connection != null && this._connection.State != System.Data.ConnectionState.Closed)
            {
                this.RollbackTransaction();
                this.CloseConnection();
            }
        }

        public override bool HasActiveTransaction
        {
            get { return this.isTransactionActive; }
        }

        /// <summary>
        /// Reports Closed before OpenConnection has created a connection, so callers of this
        /// property need no null check.
        /// </summary>
        public override System.Data.ConnectionState ConnectionState
        {
            get
            {
                if ((this._connection != null))
                {
                    return this._connection.State;
                }
                return System.Data.ConnectionState.Closed;
            }
        }

        /// <summary>
        /// Exposes the shared connection for use together with CurrentTransaction.
        /// </summary>
        internal override SqlConnection CurrentConnection
        {
            get { return this._connection; }
        }

        internal override SqlTransaction CurrentTransaction
        {
            get { return this._transaction; }
        }

        /// <summary>
        /// Returns one page of rows. An ORDER BY clause is appended unless the query already ends
        /// with one, the offset of the page is computed as startRecord, the query is limited
        /// through LimitSelectRows to the rows needed, and the command is run with startRecord and
        /// pageSize through ExecuteReaderNative. itemCount is then the number of rows returned or,
        /// when more rows may exist, the first value of sqlCount run with the same parameters.
        /// </summary>
        internal override InnovatorDataSet ExecutePageSelectByParams(string sql, int curPage, int pageSize, string orderBy, ref int itemCount, int maxRecords, InnovatorDBCommandParameterCollection dbParams, string sqlCount)
        {
            // Apply Order by conditions AFTER SELECT statement.
            // Pay attention to possible order by in subquery.
            if (!Regex.IsMatch(sql, "order by ([^\\)])+$", RegexOptions.IgnoreCase | RegexOptions.Multiline))
            {
                // The regex matches "order by" followed by characters other than ')' up to the end
                // of a line. "SELECT * FROM t ORDER BY name" matches and is left as is; "SELECT *
                // FROM (SELECT TOP 5 a FROM t ORDER BY a) x" does not, because a ')' follows the
                // inner ORDER BY, so " ORDER BY " plus orderBy is added.
                sql += " ORDER BY " + orderBy;
            }

            string limitSQL = "";
            int startRecord;

            // Offset of the page: page 3 with 20 rows per page gives (3 - 1) * 20 = 40. If the
            // product overflows, int.MaxValue is used instead of failing.
            try
            {
                //get the first record on curPage
                startRecord = checked((curPage - 1) * pageSize);
            }
            catch (OverflowException)
            {
                startRecord = int.MaxValue;
            }
            // Queries that start with SET ROWCOUNT already limit themselves and are not passed to
            // LimitSelectRows.
            if (!(Aras.Server.Core.InnovatorSQLServerDatabase.TopSpecifiedRegEx.IsMatch(sql)))
            {
                if (maxRecords > -1)
                {
                    // With a maxRecords limit, that limit is applied instead of the page end.
                    limitSQL = LimitSelectRows(sql, maxRecords, dbParams);
                }
                else
                {
                    try
                    {
                        // Without maxRecords, all rows up to the end of the page are requested:
                        // page 3 with 20 rows per page needs 3 * 20 = 60. On overflow the limit is
                        // dropped.
                        limitSQL = LimitSelectRows(sql, checked(curPage * pageSize), dbParams);
                    }
                    catch (OverflowException)
                    {
                        limitSQL = "";
                    }
                }
            }
            // An empty limit, from SET ROWCOUNT, an overflow or LimitSelectRows itself, means the
            // query runs unchanged.
            if (Operators.CompareString(limitSQL, "", false) == 0)
            {
                limitSQL = sql;
            }

            InnovatorSQLServerDbCommand cmd = (InnovatorSQLServerDbCommand)this.CreateCommand(limitSQL, dbParams);
            // The command gets the original dbParams, so the limited query must keep the same
            // parameter names.
            System.Data.DataSet ds = cmd.ExecuteReaderNative(startRecord, pageSize);
            // First value of the total: only the rows on this page.
            itemCount = ds.Tables[0].Rows.Count;
            //we should calculate itemCount separately
            if (maxRecords == -1 || maxRecords > itemCount)
            {
                // The count query runs when there is no maxRecords limit or when the limit exceeds
                // the rows read. Example: maxRecords 100 and a page of 20 rows runs sqlCount,
                // while maxRecords 10 with 10 rows returned keeps itemCount at 10. The first cell
                // of the first row is taken as the count.
                InnovatorDataSet dr = this.ExecuteSelectCommand(sqlCount, dbParams);
                itemCount = Conversions.ToInteger(dr[0, 0]);
            }
            return new InnovatorDataSet(ds);
        }

        /// <summary>
        /// Calls CallSelectNative and wraps any failure with the procedure name appended to the
        /// message; args is passed by reference but never reassigned.
        /// </summary>
        [Obsolete("Is not used in server core", false)]
        public override InnovatorDataSet CallSelect(string procName, ref Hashtable args)
        {
            try
            {
                return new InnovatorDataSet(this.CallSelectNative(procName, args));
            }
            catch (System.Exception ex)
            {
                throw new InnovatorDatabaseException((ex.Message + " in stored procedure: " + procName), ex);
            }
        }

        /// <summary>
        /// Runs procName as a stored procedure with one SqlParameter per Hashtable key, typed from
        /// its value, and fills every result set into a new invariant-culture DataSet. SqlClient
        /// binds stored procedure parameters by name, so the Hashtable's unordered enumeration does
        /// not matter. The filled DataSet goes to the caller; it is disposed here only if Fill
        /// throws.
        /// </summary>
        protected DataSet CallSelectNative(string procName, Hashtable parametersHash)
        {
            if (procName == null)
            {
                throw new System.ArgumentNullException("procName");
            }
            if (parametersHash == null)
            {
                throw new System.ArgumentNullException("parametersHash");
            }
            SqlCommand cmd = this.CreateSqlCommand(procName, System.Data.CommandType.StoredProcedure);
            IEnumerator hashKeysEnumerator = parametersHash.Keys.GetEnumerator();
            while (hashKeysEnumerator.MoveNext())
            {
                string parameterName = Conversions.ToString(hashKeysEnumerator.Current);
                SqlParameter newParameter = new SqlParameter(parameterName, parametersHash[parameterName]);
                cmd.Parameters.Add(newParameter);
            }
            DataSet ds = null;
            SqlDataAdapter dataAdapter = new SqlDataAdapter(cmd);
            try
            {
                DataSet tempDataSet = CreateDataSet();
                try
                {
                    dataAdapter.Fill(tempDataSet);
                    ds = tempDataSet;
                    tempDataSet = null;
                }
                finally
                {
                    if (tempDataSet != null)
                    {
                        tempDataSet.Dispose();
                    }
                }
            }
            finally
            {
                if (dataAdapter != null)
                {
                    ((IDisposable)dataAdapter).Dispose();
                }
            }
            return ds;
        }

        [Obsolete("Is not used in server core", false)]
        public override object CallSelectScalar(string procName, ref Hashtable args)
        {
            try
            {
                return this.CallSelectScalarNative(procName, args);
            }
            catch (System.Exception ex)
            {
                throw new InnovatorDatabaseException((ex.Message + " in stored procedure: " + procName), ex);
            }
        }

        /// <summary>
        /// Binds parameters like CallSelectNative but returns ExecuteScalar's result: the first
        /// column of the first row, or null when no rows come back.
        /// </summary>
        protected object CallSelectScalarNative(string procName, Hashtable parametersHash)
        {
            if (procName == null)
            {
                throw new System.ArgumentNullException("procName");
            }
            if (parametersHash == null)
            {
                throw new System.ArgumentNullException("parametersHash");
            }
            SqlCommand cmd = this.CreateSqlCommand(procName, System.Data.CommandType.StoredProcedure);
            IEnumerator hashKeysEnumerator = parametersHash.Keys.GetEnumerator();
            while (hashKeysEnumerator.MoveNext())
            {
                string parameterName = Conversions.ToString(hashKeysEnumerator.Current);
                SqlParameter newParameter = new SqlParameter(parameterName, parametersHash[parameterName]);
                cmd.Parameters.Add(newParameter);
            }
            return cmd.ExecuteScalar();
        }

        /// <summary>
        /// Fills the result of a text query into a new invariant-culture DataSet; the caller owns
        /// the returned DataSet.
        /// </summary>
        protected DataSet ExecuteSelectNative(string selectQuery)
        {
            SqlCommand cmd = this.CreateSqlCommand(selectQuery, System.Data.CommandType.Text);
            DataSet ds = null;
            SqlDataAdapter dataAdapter = new SqlDataAdapter(cmd);
            try
            {
                DataSet tempDataSet = InnovatorSQLServerDatabase.CreateDataSet();
                try
                {
                    dataAdapter.Fill(tempDataSet);
                    ds = tempDataSet;
                    tempDataSet = null;
                }
                finally
                {
                    if (tempDataSet != null)
                    {
                        tempDataSet.Dispose();
                    }
                }
            }
            finally
            {
                if (dataAdapter != null)
                {
                    ((IDisposable)dataAdapter).Dispose();
                }
            }
            return ds;
        }

        /// <summary>
        /// Paged variant: DataAdapter.Fill skips startRecord rows and stores at most maxRecords
        /// rows in a table named sourceTable, which defaults to "Table". A maxRecords of 0 returns
        /// all rows after startRecord.
        /// </summary>
        protected DataSet ExecuteSelectNative(string selectQuery, int startRecord, int maxRecords, string sourceTable)
        {
            if ((sourceTable == null))
            {
                sourceTable = "Table";
            }
            SqlCommand cmd = this.CreateSqlCommand(selectQuery, System.Data.CommandType.Text);
            DataSet ds = null;
            SqlDataAdapter dataAdapter = new SqlDataAdapter(cmd);
            try
            {
                DataSet tempDataSet = CreateDataSet();
                try
                {
                    dataAdapter.Fill(tempDataSet, startRecord, maxRecords, sourceTable);
                    ds = tempDataSet;
                    tempDataSet = null;
                }
                finally
                {
                    if (tempDataSet != null)
                    {
                        tempDataSet.Dispose();
                    }
                }
            }
            finally
            {
                if (dataAdapter != null)
                {
                    ((IDisposable)dataAdapter).Dispose();
                }
            }
            return ds;
        }

        /// <summary>
        /// Runs a text statement with ready-made SqlParameter objects and returns ExecuteNonQuery's
        /// affected-row count. Each parameter is added to the new command, so it must not already
        /// sit in another command's collection. Any failure, including a null array, is wrapped
        /// with the SQL text appended to the message.
        /// </summary>
        internal int ExecuteSQL(string sql, SqlParameter[] sqlParams)
        {
            try
            {
                SqlCommand command = this.CreateSqlCommand(sql, CommandType.Text);
                for (int i = 0; i <= sqlParams.Length - 1; i += 1)
                {
                    command.Parameters.Add(sqlParams[i]);
                }
                return command.ExecuteNonQuery();
            }
            catch (System.Exception ex)
            {
                throw new InnovatorDatabaseException((ex.Message + " in SQL: " + sql), ex);
            }
        }

        /// <summary>
        /// Reverts the impersonation made by OpenConnection or StopExecuteAsSecuredUser, so
        /// following statements run as the connection's login. The cookie must come from the most
        /// recent EXECUTE AS, so each call has to be followed by StopExecuteAsSecuredUser before
        /// the next one.
        /// </summary>
        internal override void BeginExecuteAsSecuredUser()
        {
            this.ExecuteSQL("REVERT WITH COOKIE=@key;", new SqlParameter[] { new SqlParameter("@key", SqlDbType.VarBinary, 100) { Value = this._connectionKey } });
        }

        internal override void StopExecuteAsSecuredUser()
        {
            // Impersonates the database user again and stores the new cookie; the previous cookie
            // is no longer the one REVERT needs.
            InnovatorDataSet dataset = this.ExecuteSelectCommand("DECLARE @cookie varbinary(100);EXECUTE AS User='aras_innovator' WITH COOKIE INTO @cookie;SELECT @cookie as val /*StopExecuteAsSecuredUser marker*/");
            this._connectionKey = dataset["val"];
        }

        /// <summary>
        /// Denies SELECT on one column to the impersonated user; the DENY runs under the login,
        /// between the revert and the re-impersonation. Names are bracketed and upper-cased, so
        /// table "doc" and column "hash" give DENY SELECT ON [DOC] ([HASH]) TO the user named in
        /// the statement.
        /// </summary>
        internal override void AddMd5ColumnProtection(string tableName, string columnName)
        {
            this.BeginExecuteAsSecuredUser();
            string sql = "DENY SELECT ON " + GetSafeDbObjectName(tableName) + " (" + GetSafeDbObjectName(columnName) + ") TO [aras_innovator]";
            this.ExecuteSQL(sql);
            this.StopExecuteAsSecuredUser();
        }

        /// <summary>
        /// Undoes AddMd5ColumnProtection: REVOKE removes the column-level DENY, again executed
        /// under the login.
        /// </summary>
        internal override void RemoveMd5ColumnProtection(string tableName, string columnName)
        {
            this.BeginExecuteAsSecuredUser();
            string sql = "REVOKE SELECT ON " + GetSafeDbObjectName(tableName) + " (" + GetSafeDbObjectName(columnName) + ") TO [aras_innovator]";
            this.ExecuteSQL(sql);
            this.StopExecuteAsSecuredUser();
        }

        /// <summary>
        /// Executes a prepared command and turns error 2627 into typed exceptions: a message
        /// containing "UNIQUE KEY" gives DBUniqueConstraintViolationException, otherwise one
        /// containing "PRIMARY KEY" gives DBPrimaryKeyConstraintViolationException. Other
        /// SqlExceptions, and 2627 messages with neither phrase, are wrapped with the command text.
        /// Exceptions that are not SqlException pass through unchanged.
        /// </summary>
        internal override int ExecuteSQL(InnovatorDBCommand cmd)
        {
            try
            {
                return cmd.ExecuteUpdater();
            }
            catch (SqlException ex)
            {
                //Throw DBUniqueConstraintViolationException exception  if Unique Constrain Violation exception occurred
                //Throw DBPrimaryKeyConstraintViolationException exception  if PRIMARY KEY constraint violation  occurred.
                if (ex.Number == InnovatorSQLServerDatabase.ViolationOfSomeConstraintCannotInsertDuplicate)
                {
                    string exText = ex.Message;
                    // Singleline lets '.' cross line breaks, so the pattern matches when the
                    // phrase appears anywhere in the message, not only on its first line.
                    Regex reEx = new Regex("^.*UNIQUE KEY.*$", RegexOptions.Singleline);
                    if ((reEx.IsMatch(exText) == true))
                    {
                        throw new DBUniqueConstraintViolationException(ex);
                    }
                    // when PRIMARY KEY violated
                    reEx = new Regex("^.*PRIMARY KEY.*$", RegexOptions.Singleline);
                    if ((reEx.IsMatch(exText) == true))
                    {
                        throw new DBPrimaryKeyConstraintViolationException(ex);
                    }
                }
                // The cast expects the SQL Server wrapper that CreateCommand builds; its
                // CommandText is added to the message.
                InnovatorSQLServerDbCommand ixCmd = (InnovatorSQLServerDbCommand)cmd;
                throw new InnovatorDatabaseException(ex.Message + " in SQL: " + ixCmd.SqlCommand.CommandText, ex);
            }
        }

        /// <summary>
        /// Returns true when ExecuteSQL reports a non-zero count; rollbackSql is left unchanged.
        /// </summary>
        public override bool ExecuteDDL(string sql, ref string rollbackSql)
        {
            return (this.ExecuteSQL(sql) != 0);
        }

        /// <summary>
        /// Upper-cases the name and doubles every ']' before enclosing it in brackets, so "doc]x"
        /// becomes "[DOC]]X]".
        /// </summary>
        private static string GetSafeDbObjectName(string name)
        {
            // Converts name from string to SQL SERVER to bind name
            // to EXEC. Format [name].
            return ("[" + Strings.UCase(name).Replace("]", "]]") + "]");
        }

        public override string GetTableName(string name)
        {
            // Converts name from string to SQL SERVER to bind name
            // to EXEC. Format [name]. 
            return GetSafeDbObjectName(name);
        }

        /// <summary>
        /// The table name of an item type comes from Instance_data; a null item type is rejected
        /// before the lookup.
        /// </summary>
        public override string GetTableName(ItemTypeInfo itemType)
        {
            if ((itemType == null))
            {
                throw new System.ArgumentNullException("itemType");
            }
            return GetSafeDbObjectName(itemType.Instance_data);
        }

        /// <summary>
        /// Same mapping for a relationship type, without a null check.
        /// </summary>
        internal override string GetTableName(RelationshipTypeInfo relationshipType)
        {
            return GetSafeDbObjectName(relationshipType.Instance_data);
        }

        /// <summary>
        /// The sql* methods return SQL Server spellings of portable functions and operators, such
        /// as ISNULL for null replacement and LEN for length.
        /// </summary>
        public override string sqlNull()
        {
            return "ISNULL";
        }

        public override string sqlNow()
        {
            // function returned current GMT DateTime
            return "GETUTCDATE()";
        }

        public override string sqlSubstring()
        {
            return "SUBSTRING";
        }

        public override string sqlLength()
        {
            return "LEN";
        }

        /// <summary>
        /// String concatenation in SQL Server uses +.
        /// </summary>
        public override string sqlStringPlus()
        {
            return "+";
        }

        /// <summary>
        /// Builds a typed literal: the text goes through DB.EscapeString, sits in an N-prefixed
        /// Unicode literal and is cast to the type GetSQLType produces for the same arguments.
        /// </summary>
        internal override string sqlCast(string data, InnovatorDataType innovatorType, int? storedLength, string prec, Nullable<int> scale)
        {
            return "CAST(N'" + DB.EscapeString(data) + "' AS " + GetSQLType(innovatorType, storedLength, prec, scale) + ")";
        }

        /// <summary>
        /// Maps an item data type to a column type. Missing precision becomes 38 and missing scale
        /// 0, so decimal_ without either gives DECIMAL(38,0), while prec "10" with scale 2 gives
        /// DECIMAL(10,2). Types not listed, ml_string_ among them, fall back to NVARCHAR(128).
        /// </summary>
        [SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
        internal override string GetSQLType(InnovatorDataType dataType, int? storedLength, string prec, Nullable<int> scale)
        {
            if (prec == null || prec == "")
            {
                prec = "38";
            }
            if (scale == null)
            {
                scale = 0;
            }

            switch (dataType)
            {
                case InnovatorDataType.string_:
                    // string_ without a stored length gets 128 characters; with a length of 64 it
                    // becomes NVARCHAR(64).
                    if (storedLength == null)
                    {
                        return "NVARCHAR(128)";
                    }
                    else
                    {
                        return "NVARCHAR(" + Conversions.ToString(Conversions.ToUInteger(storedLength)) + ")";
                    }
                case InnovatorDataType.integer_:
                    {
                        return "INTEGER";
                    }
                case InnovatorDataType.float_:
                    {
                        return "FLOAT";
                    }
                case InnovatorDataType.decimal_:
                    {
                        return "DECIMAL(" + Conversions.ToString(Conversions.ToUInteger(prec)) + "," + Conversions.ToString(Conversions.ToUInteger(scale)) + ")";
                    }
                case InnovatorDataType.date_:
                    {
                        return "DATETIME";
                    }
                case InnovatorDataType.boolean_:
                    {
                        return "CHAR(1)";
                    }
                // The four list types always take their size from storedLength.
                case InnovatorDataType.list_:
                case InnovatorDataType.filter_list_:
                case InnovatorDataType.color_list_:
                case InnovatorDataType.mv_list_:
                    {
                        return "NVARCHAR(" + Conversions.ToString(Conversions.ToUInteger(storedLength)) + ")";
                    }
                case InnovatorDataType.text_:
                case InnovatorDataType.formatted_text_:
                    {
                        return "NVARCHAR(MAX)";
                    }
                // Item references and md5 values are both stored as 32 fixed characters, the same
                // size GetSqlDbTypeSize reports.
                case InnovatorDataType.item_:
                case InnovatorDataType.md5_:
                    {
                        return "CHAR(32)";
                    }
                case InnovatorDataType.color_:
                    {
                        return "CHAR(7)";
                    }
                case InnovatorDataType.image_:
                    {
                        return "NVARCHAR(128)";
                    }
                case InnovatorDataType.sequence_:
                    {
                        return "NVARCHAR(256)";
                    }
                default:
                    {
                        return "NVARCHAR(128)";
                    }
            }
        }

        /// <summary>
        /// SQL Server allows SELECT without FROM, so this fragment is only a space.
        /// </summary>
        public override string sqlSelectFromNothing()
        {
            return " ";
        }

        /// <summary>
        /// Builds a CONVERT expression with style 126, the ISO 8601 form yyyy-mm-ddThh:mi:ss.mmm,
        /// from the date parts with invariant digits; the DateTime's Kind is ignored and
        /// milliseconds are padded to three digits.
        /// </summary>
        public override string ConvertDotNetDateToSqlDate(System.DateTime dt)
        {
            const string SQL_SERVER_DATATIME_FORMAT_STRING = "CONVERT(DATETIME, '{0:D4}-{1:D2}-{2:D2}T{3:D2}:{4:D2}:{5:D2}.{6:D3}', 126)";
            return string.Format(CultureInfo.InvariantCulture, SQL_SERVER_DATATIME_FORMAT_STRING,
                                dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second, dt.Millisecond);
        }

        /// <summary>
        /// True when fn_helpcollations lists a collation with exactly this name; the name is bound
        /// as a parameter.
        /// </summary>
        internal override bool IsValidDbCollation(string collation)
        {
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@name", InnovatorDataType.string_, collation);
            InnovatorDataSet dr = this.ExecuteSelectCommand("SELECT [NAME] FROM fn_helpcollations() WHERE [NAME]=@name", p1);
            return (!dr.Eof);
        }

        /// <summary>
        /// Creates a table with only an id CHAR(32) column as its primary key, named by
        /// GetNewPKName and prefixed by the configured owner. An existing table makes the call a
        /// no-op, and each real creation consumes one sequence value.
        /// </summary>
        public override void CreateTable(string tableName)
        {
            //If Table with tableName already exists, then ignore this method.
            if ((this.TableExists(tableName) == true))
            {
                return;
            }

            string sql = "CREATE TABLE " + this.GetDBObjectOwnerPrefix() + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + "(id CHAR(32), CONSTRAINT " + this.GetNewPKName() + " PRIMARY KEY (id))";
            this.ExecuteSQL(sql);
        }

        public override void RenameTable(string oldTableName, string newTableName)
        {
            //If Table with oldTableName does not exist, then ignore this method.
            if ((this.TableExists(oldTableName) == false))
            {
                return;
            }
            // sp_rename gets both names bracketed and upper-cased.
            string sql = "EXECUTE sp_rename " + InnovatorSQLServerDatabase.GetSafeDbObjectName(oldTableName) + ", " + InnovatorSQLServerDatabase.GetSafeDbObjectName(newTableName);
            this.ExecuteSQL(sql);
        }

        public override void DropTable(string tableName)
        {
            //If Table with tableName does not exist, then ignore this method.
            if ((this.TableExists(tableName) == false))
            {
                return;
            }
            string sql = "DROP TABLE " + this.GetTableName(tableName);
            this.ExecuteSQL(sql);
        }

        public override void DropView(string viewName)
        {
            //If View with viewName does not exist, then ignore this method.
            if ((this.ViewExists(viewName) == false))
            {
                return;
            }
            string sql = "DROP VIEW " + this.GetTableName(viewName);
            this.ExecuteSQL(sql);
        }

        /// <summary>
        /// Adds a column whose type, collation, default and nullability come from
        /// GetColumnDefinition with the Add action; a missing table makes it a no-op.
        /// </summary>
        internal override void AddColumn(string tableName, InnovatorDBColumn column)
        {
            //If Table with tableName does not exist, then ignore this method.
            if ((this.TableExists(tableName) == false))
            {
                return;
            }
            string sqlColumnDefinition = this.GetColumnDefinition(column, ActionOnDbTableColumn.Add);
            string sql = "ALTER TABLE " + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + " ADD " + InnovatorSQLServerDatabase.GetSafeDbObjectName(column.Name) + " " + sqlColumnDefinition;
            this.ExecuteSQL(sql);
        }

        public override void RenameColumn(string tableName, string oldColumnName, string newColumnName)
        {
            //If Table does not contain column with oldColumnName, then ignore this method.
            if ((this.TableColumnExists(tableName, oldColumnName) == false))
            {
                return;
            }
            // sp_rename for a column takes the old name as 'table.column' in quotes and the object
            // type 'COLUMN', giving for example '[DOC].[TITLE]', [NAME], 'COLUMN'.
            string sql = "EXECUTE sp_rename '" + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + "." + InnovatorSQLServerDatabase.GetSafeDbObjectName(oldColumnName) + "', " + InnovatorSQLServerDatabase.GetSafeDbObjectName(newColumnName) + ", 'COLUMN'";
            this.ExecuteSQL(sql);
        }

        /// <summary>
        /// Changes type, collation and nullability of an existing column; the Alter action leaves
        /// out the DEFAULT clause, which ALTER COLUMN in SQL Server does not accept.
        /// </summary>
        internal override void AlterColumn(string tableName, InnovatorDBColumn column)
        {
            //If Table does not contain column with provided name, then ignore this method.
            if ((this.TableExists(tableName) == false || this.TableColumnExists(tableName, column.Name) == false))
            {
                return;
            }
            string sqlColumnDefinition = this.GetColumnDefinition(column, ActionOnDbTableColumn.Alter);
            string sql = "ALTER TABLE " + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + " ALTER COLUMN " + InnovatorSQLServerDatabase.GetSafeDbObjectName(column.Name) + " " + sqlColumnDefinition;
            this.ExecuteSQL(sql);
        }

        /// <summary>
        /// Drops the column only when both table and column exist. SQL Server refuses to drop a
        /// column that a constraint depends on, so a column with a default needs
        /// DropColumnConstraints first.
        /// </summary>
        public override void DropColumn(string tableName, string columnName)
        {
            //If Table does not contain column with provided name, then ignore this method.
            if ((this.TableExists(tableName) == false || this.TableColumnExists(tableName, columnName) == false))
            {
                return;
            }
            string sql = "ALTER TABLE " + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + " DROP COLUMN " + InnovatorSQLServerDatabase.GetSafeDbObjectName(columnName);
            this.ExecuteSQL(sql);
        }

        /// <summary>
        /// Builds the text after the column name: type, optional COLLATE, DEFAULT for the Add
        /// action, then NULL or NOT NULL. A collation that fn_helpcollations does not list is
        /// dropped without error. Example: string_ of length 64, no collation, Add, DefaultValue ""
        /// and Nullable false gives NVARCHAR(64) DEFAULT '' WITH VALUES  NOT NULL.
        /// </summary>
        internal override string GetColumnDefinition(InnovatorDBColumn column, ActionOnDbTableColumn action)
        {
            string sqlColumnDefinition = null;
            //Set the column data type
            sqlColumnDefinition = GetSQLType(column.DataType, column.StoredLength, column.Precision, column.Scale);
            //Check if collation valid
            if ((!string.IsNullOrEmpty(column.Collation)) && this.IsValidDbCollation(column.Collation))
            {
                sqlColumnDefinition = sqlColumnDefinition + " COLLATE " + column.Collation;
            }
            // Set the column default
            if ((action == ActionOnDbTableColumn.Add)
                && (column.DefaultValue != null))
            {
                // An empty default is written as two quotes; a null DefaultValue adds no DEFAULT
                // at all.
                if (string.IsNullOrEmpty(column.DefaultValue))
                {
                    sqlColumnDefinition = sqlColumnDefinition + " DEFAULT ''";
                }
                else
                {
                    // Other defaults are cast with empty precision and null scale, so a decimal
                    // default is cast as DECIMAL(38,0) whatever the column's own precision.
                    sqlColumnDefinition = sqlColumnDefinition + " DEFAULT " + this.sqlCast(column.DefaultValue, column.DataType, column.StoredLength, "", null);
                }

                if ((column.Nullable == false))
                {
                    sqlColumnDefinition = sqlColumnDefinition + " WITH VALUES ";
                }
            }
            //Set NULL/NOT NULL parameter
            if ((column.Nullable == true))
            {
                sqlColumnDefinition = sqlColumnDefinition + " NULL";
            }
            else
            {
                sqlColumnDefinition = sqlColumnDefinition + " NOT NULL";
            }
            return sqlColumnDefinition;
        }

        /// <summary>
        /// defaultConstr is inserted as SQL text, not as a literal, so the caller passes a ready
        /// expression such as a quoted string or a function call.
        /// </summary>
        public override void AddColumnConstraints(string tableName, string columnName, string defaultConstr)
        {
            //If Table does not contain column with provided name, then ignore this method.
            if ((this.TableColumnExists(tableName, columnName) == false))
            {
                return;
            }
            string sql = "ALTER TABLE " + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + "ADD DEFAULT " + defaultConstr + " FOR " + InnovatorSQLServerDatabase.GetSafeDbObjectName(columnName);
            this.ExecuteSQL(sql);
        }

        /// <summary>
        /// Finds the default constraint on the column through the shared sysconstraints lookup with
        /// type D and drops it by name; a column without a default is left alone.
        /// </summary>
        public override void DropColumnConstraints(string tableName, string columnName)
        {
            //If Table does not contain column with provided name, then ignore this method.
            if ((this.TableColumnExists(tableName, columnName) == false))
            {
                return;
            }
            string constrName = this.GetExistentDefConstrName(tableName, columnName);
            if (!string.IsNullOrEmpty(constrName))
            {
                string sql = "ALTER TABLE " + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + " DROP CONSTRAINT " + InnovatorSQLServerDatabase.GetSafeDbObjectName(constrName);
                this.ExecuteSQL(sql);
            }
        }

        public override string GetExistentIndexName(string tableName, string columnName)
        {
            string result = null;
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@name", InnovatorDataType.string_, columnName);
            p1.Add("@tableName", InnovatorDataType.string_, tableName);
            p1.Add("@type", InnovatorDataType.string_, "U");
            p1.Add("@status1", InnovatorDataType.integer_, 64);
            p1.Add("@status2", InnovatorDataType.integer_, 2);
            const string SQL_SELECT = "DECLARE @tableID int; SELECT @tableID=[ID] FROM [sysobjects] WHERE [NAME]=@tableName and [TYPE]=@type; SELECT [NAME] AS [indexName] FROM [sysindexes] WHERE [ID]=@tableID AND [INDID] IN (SELECT [INDID] FROM [sysindexkeys]           WHERE            [ID]=@tableID AND            [COLID]=(SELECT [COLID] FROM [syscolumns] WHERE [ID]=@tableID AND [NAME]=@name)          ) AND ([STATUS] & @status1)=0 and ([STATUS] & @status2)=0";
            InnovatorDataSet dr = this.ExecuteSelectCommand(SQL_SELECT, p1);
            result = "";
            if (!(dr.Eof) && !(dr.IsNull("indexName")))
            {
                result = Conversions.ToString(dr["indexName"]);
            }
            return result;
        }

        /// <summary>
        /// Names a new index "ind" plus the next value of the sequence named "DB Constraint
        /// Number", so value 1207 gives ind1207. Names longer than 30 characters throw; an empty
        /// sequence result is returned as is, without the prefix.
        /// </summary>
        public override string GetNewIndexName()
        {
            string indexName = this.GetNextSequenceValue("name", "DB Constraint Number");
            if (!string.IsNullOrEmpty(indexName))
            {
                indexName = "ind" + indexName;
                if ((Strings.Len(indexName) > 30))
                {
                    throw new InnovatorDatabaseException(("GetNewIndexName: index name is too long (" + indexName + ")."));
                }
            }
            return indexName;
        }

        /// <summary>
        /// Creates a single-column index with a fresh name when the column exists; the name is
        /// drawn only after the existence check, so skipped calls consume no sequence value.
        /// </summary>
        public override void AddIndex(string tableName, string columnName)
        {
            // If table does not contain column with columnName then ignore the method
            if ((this.TableColumnExists(tableName, columnName) == false))
            {
                return;
            }
            string sIndexName = this.GetNewIndexName();
            string sql = "CREATE INDEX " + InnovatorSQLServerDatabase.GetSafeDbObjectName(sIndexName) + " ON " + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + " (" + InnovatorSQLServerDatabase.GetSafeDbObjectName(columnName) + ")";
            this.ExecuteSQL(sql);
        }

        /// <summary>
        /// Drops the index GetExistentIndexName reports, using the table.index form of DROP INDEX;
        /// no index means no statement.
        /// </summary>
        public override void RemoveIndex(string tableName, string columnName)
        {
            string existentIndexName = this.GetExistentIndexName(tableName, columnName);
            if (!string.IsNullOrEmpty(existentIndexName))
            {
                string sql = "DROP INDEX " + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + "." + InnovatorSQLServerDatabase.GetSafeDbObjectName(existentIndexName);
                this.ExecuteSQL(sql);
            }
        }

        /// <summary>
        /// Overload without an exception normalizer.
        /// </summary>
        internal override void InsertOneRowParametrized(string tableName, InnovatorDBCommandParameterCollection cmdParamCollection)
        {
            this.InsertOneRowParametrized(tableName, cmdParamCollection, null);
        }

        internal override void InsertOneRowParametrized(string tableName, InnovatorDBCommandParameterCollection cmdParamCollection, ExceptionNormalizer normalizer)
        {
            string[] sqlColumNamesArr = new string[cmdParamCollection.Count];
            string[] sqlColumParamsArr = new string[cmdParamCollection.Count];
            InnovatorDBCommandParameterCollection newInnovatorCmdParamCollection = new InnovatorDBCommandParameterCollection();

            //Initialize 
            int i = 0;
            for (; i <= cmdParamCollection.Count - 1; i++)
            {
                InnovatorDBCommandParameter curCmdParam = cmdParamCollection[i];
                // The new name depends only on the position i, so column i and value i always line
                // up after String.Join.
                string newInnovatorCmdParamName = "@p" + Conversions.ToString(i);

                //Add command param to DbName string
                sqlColumNamesArr[i] = GetSafeDbObjectName(curCmdParam.Name.Substring(1));
                //Add parameter name to SQL parameters collection.
                sqlColumParamsArr[i] = newInnovatorCmdParamName;
                //Add new parameter to collection
                newInnovatorCmdParamCollection.Add(new InnovatorDBCommandParameter(newInnovatorCmdParamName, curCmdParam.DataType, curCmdParam.Value));
            }

            StringBuilder sql = new StringBuilder();
            sql.AppendFormat(CultureInfo.InvariantCulture, "INSERT INTO {0} ( {1} ) VALUES ( {2} )",
                GetSafeDbObjectName(tableName), String.Join(",", sqlColumNamesArr), String.Join(",", sqlColumParamsArr));

            // The normalizer, which may be null, is handed to the ExecuteSQL overload together
            // with the renumbered parameters.
            this.ExecuteSQL(sql.ToString(), newInnovatorCmdParamCollection, normalizer);
        }

        /// <summary>
        /// Increments one sequence row and returns its formatted value. A separate instance built
        /// from the same configuration element opens its own connection, so the increment commits
        /// independently and is not undone by a rollback of the caller's transaction. The row is
        /// read WITH (UPDLOCK) inside a Serializable transaction, so concurrent callers wait for
        /// each other instead of getting the same value. If no row matches, an empty string is
        /// returned and the empty transaction is committed.
        /// </summary>
        public override string GetNextSequenceValue(string criteriaColumn, string criteriaValue)
        {
            string resultVal = "";
            using (InnovatorSQLServerDatabase innovatorDb = new InnovatorSQLServerDatabase(this.databaseConnectNd))
            {
                innovatorDb.OpenConnection();
                try
                {
                    bool bCommit = false;
                    // Serializable is passed directly, bypassing the constructor's limit to
                    // ReadCommitted or Snapshot.
                    innovatorDb.BeginTransaction(IsolationLevel.Serializable);
                    try
                    {
                        InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
                        // The criteria value is bound as an item_ parameter only for the exact,
                        // case-sensitive column name "id"; any other column gets a string_
                        // parameter.
                        if (String.Equals("id", criteriaColumn, StringComparison.Ordinal))
                        {
                            p1.Add("@value", InnovatorDataType.item_, criteriaValue);
                        }
                        else
                        {
                            p1.Add("@value", InnovatorDataType.string_, criteriaValue);
                        }
                        string tableName = GetTableName("Sequence");
                        // The criteria column is bracketed and upper-cased like other identifiers,
                        // while the value stays a parameter.
                        string sqlSelect = "SELECT id, \r\n       current_value, \r\n       step, \r\n       pad_to, \r\n       pad_with, \r\n       prefix, \r\n       suffix \r\nFROM   " + tableName + " WITH (UPDLOCK) \r\nWHERE  " + InnovatorSQLServerDatabase.GetSafeDbObjectName(criteriaColumn) + " = @value ";
                        InnovatorDataSet dr = innovatorDb.ExecuteSelectCommand(sqlSelect, p1);
                        if (!dr.Eof)
                        {
                            string id = Conversions.ToString(dr["id"]);
                            int iCurrentValue = Conversions.ToInteger(dr["current_value", 0]);
                            int iStep = Conversions.ToInteger(dr["step", 1]);
                            int iPadTo = Conversions.ToInteger(dr["pad_to", 0]);
                            string vPadWith = Conversions.ToString(dr["pad_with", ""]);
                            string vPrefix = Conversions.ToString(dr["prefix", ""]);
                            string vSufix = Conversions.ToString(dr["suffix", ""]);
                            // Checked arithmetic makes an overflow throw, which leaves bCommit
                            // false, so the finally block rolls back and the stored value is
                            // unchanged.
                            iCurrentValue = checked(iCurrentValue + iStep);
                            p1 = new InnovatorDBCommandParameterCollection();
                            p1.Add("@id", InnovatorDataType.item_, id);
                            p1.Add("@value", InnovatorDataType.integer_, iCurrentValue);
                            sqlSelect = "UPDATE " + tableName + " SET current_value=@value WHERE id=@id";
                            innovatorDb.ExecuteSQL(sqlSelect, p1);
                            resultVal = Conversions.ToString(iCurrentValue);
                            int intI = 0;
                            int currValLen = (Strings.Len(resultVal));
                            // Padding prepends the whole pad_with string once per missing digit.
                            // Example: current_value 41, step 1, pad_to 5, pad_with "0" and prefix
                            // "P-" give 42, then 00042, then P-00042. With pad_with "ab" and
                            // pad_to 3 the value 7 becomes abab7, since the count ignores the pad
                            // string's length.
                            for (intI = 1; intI <= (iPadTo - currValLen); intI++)
                            {
                                resultVal = vPadWith + resultVal;
                            }
                            resultVal = vPrefix + resultVal + vSufix;
                        }
                        // Reached whenever the block completes, including when no row matched.
                        bCommit = true;
                    }
                    finally
                    {
                        if (bCommit)
                        {
                            innovatorDb.CommitTransaction();
                        }
                        else
                        {
                            innovatorDb.RollbackTransaction();
                        }
                    }
                }
                finally
                {
                    // Closing reverts the helper connection's impersonation and runs whether the
                    // transaction was committed or rolled back.
                    innovatorDb.CloseConnection();
                }
            }
            return resultVal;
        }

        /// <summary>
        /// True for any table type other than VIEW with this name in INFORMATION_SCHEMA.TABLES; the
        /// name is not schema-qualified, so a table in any schema visible to the user counts.
        /// </summary>
        public override bool TableExists(string tableName)
        {
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@name", InnovatorDataType.string_, tableName);
            p1.Add("@type", InnovatorDataType.string_, "VIEW");
            const string SQL_SELECT = "SELECT * \r\nFROM   [INFORMATION_SCHEMA].[TABLES] \r\nWHERE  [TABLE_NAME] = @name \r\n       AND [TABLE_TYPE] <> @type ";
            InnovatorDataSet dr = this.ExecuteSelectCommand(SQL_SELECT, p1);
            return (!dr.Eof);
        }

        /// <summary>
        /// Counterpart of TableExists that matches only rows whose type is VIEW.
        /// </summary>
        public override bool ViewExists(string viewName)
        {
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@name", InnovatorDataType.string_, viewName);
            p1.Add("@type", InnovatorDataType.string_, "VIEW");
            const string SQL_SELECT = "SELECT * \r\nFROM   [INFORMATION_SCHEMA].[TABLES] \r\nWHERE  [TABLE_NAME] = @name \r\n       AND [TABLE_TYPE] = @type ";
            InnovatorDataSet dr = this.ExecuteSelectCommand(SQL_SELECT, p1);
            return (!dr.Eof);
        }

        /// <summary>
        /// True when INFORMATION_SCHEMA.COLUMNS has the column for a table or view of that name, in
        /// any schema.
        /// </summary>
        public override bool TableColumnExists(string tableName, string columnName)
        {
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@table_nm", InnovatorDataType.string_, tableName);
            p1.Add("@column_nm", InnovatorDataType.string_, columnName);
            const string SQL_SELECT = "SELECT [COLUMN_NAME] \r\nFROM   [INFORMATION_SCHEMA].[COLUMNS] \r\nWHERE  [TABLE_NAME] = @table_nm \r\n       AND [COLUMN_NAME] = @column_nm ";
            InnovatorDataSet dr = this.ExecuteSelectCommand(SQL_SELECT, p1);
            return (!dr.Eof);
        }

        /// <summary>
        /// Finds the primary key object (XTYPE PK) whose parent is the user table with this name in
        /// the legacy sysobjects view; returns the first name or an empty string.
        /// </summary>
        public override string GetExistentPKName(string tableName)
        {
            string result = null;
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@name", InnovatorDataType.string_, tableName);
            p1.Add("@type", InnovatorDataType.string_, "U");
            p1.Add("@xtype", InnovatorDataType.string_, "PK");
            result = "";
            const string SQL_SELECT = "SELECT [NAME] AS [pkName] \r\nFROM   [sysobjects] \r\nWHERE  [parent_obj] = (SELECT [ID] \r\n                       FROM   [sysobjects] \r\n                       WHERE  [NAME] = @name \r\n                              AND [TYPE] = @type) \r\n       AND [XTYPE] = @xtype ";
            InnovatorDataSet dr = this.ExecuteSelectCommand(SQL_SELECT, p1);
            if (!(dr.Eof))
            {
                result = Conversions.ToString(dr["pkName", ""]);
            }
            return result;
        }

        /// <summary>
        /// Same scheme as GetNewIndexName with the prefix "pk"; CreateTable calls it for each new
        /// table.
        /// </summary>
        public override string GetNewPKName()
        {
            string pkName = this.GetNextSequenceValue("name", "DB Constraint Number");
            if (!string.IsNullOrEmpty(pkName))
            {
                pkName = "pk" + pkName;
                if ((Strings.Len(pkName) > 30))
                {
                    throw new InnovatorDatabaseException(("GetNewPKName: primary key name is too long (" + pkName + ")."));
                }
            }
            return pkName;
        }

        /// <summary>
        /// Returns the first UNIQUE constraint (XTYPE UQ) of the table, skipping the ones
        /// AddVersionUniqueConstraint names. In LIKE, '_' matches any one character and '%' any
        /// run, so every name of the form UC_&lt;text&gt;_ConfigId_Generation is skipped, not only
        /// the one built for this table.
        /// </summary>
        public override string GetExistentUConstrName(string tableName)
        {
            string result = null;
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@name", InnovatorDataType.string_, tableName);
            p1.Add("@type", InnovatorDataType.string_, "U");
            p1.Add("@xtype", InnovatorDataType.string_, "UQ");
            result = "";
            const string SQL_SELECT = "SELECT [NAME] AS [uconstrName] \r\nFROM   [sysobjects] \r\nWHERE  [parent_obj] = (SELECT [ID] \r\n                       FROM   [sysobjects] \r\n                       WHERE  [NAME] = @name \r\n                              AND [TYPE] = @type) \r\n       AND [XTYPE] = @xtype \r\n       AND [NAME] NOT LIKE 'UC_%_ConfigId_Generation'";
            InnovatorDataSet dr = this.ExecuteSelectCommand(SQL_SELECT, p1);
            if (!(dr.Eof))
            {
                result = Conversions.ToString(dr["uconstrName", ""]);
            }
            return result;
        }

        /// <summary>
        /// Lists the names of all constraints that INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE ties
        /// to the column, in the order returned. Empty names throw a plain Exception before the
        /// query; no match gives an empty collection.
        /// </summary>
        public override Collection<string> GetConstraintByTableAndColumn(string tableName, string columnName)
        {
            Collection<string> result = null;
            if (string.IsNullOrEmpty(tableName) || string.IsNullOrEmpty(columnName))
            {
                throw new System.Exception(InformationalStrings.UnsuccessTableOrColumnNameCannotEmpty);
            }
            result = new Collection<string>();
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@table_nm", InnovatorDataType.string_, tableName);
            p1.Add("@column_nm", InnovatorDataType.string_, columnName);
            InnovatorDataSet dataSet = this.ExecuteSelectCommand(
                @"SELECT CONSTRAINT_NAME FROM INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE WHERE TABLE_NAME = @table_nm AND COLUMN_NAME = @column_nm", p1);

            while (!dataSet.Eof)
            {
                result.Add(dataSet.Fields.GetValue(0).ToString());
                dataSet.MoveNext();
            }
            return result;
        }

        /// <summary>
        /// Lists indexes that contain the column, as key or included column, excluding indexes that
        /// back UNIQUE constraints; primary key indexes stay in the list because
        /// is_unique_constraint is 0 for them. Empty names throw before the query.
        /// </summary>
        public override Collection<string> GetIndexesByTableAndColumn(string tableName, string columnName)
        {
            Collection<string> result = null;
            if (string.IsNullOrEmpty(tableName) || string.IsNullOrEmpty(columnName))
            {
                throw new System.Exception(InformationalStrings.UnsuccessTableOrColumnNameCannotEmpty);
            }
            result = new Collection<string>();
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@table_nm", InnovatorDataType.string_, tableName);
            p1.Add("@column_nm", InnovatorDataType.string_, columnName);
            InnovatorDataSet dataSet = this.ExecuteSelectCommand(
                @"SELECT IndexName = ind.name FROM sys.indexes ind " +
                @" INNER JOIN sys.index_columns ic ON " +
                @" ind.object_id = ic.object_id and ind.index_id = ic.index_id " +
                @" INNER JOIN sys.columns col ON ic.object_id = col.object_id and ic.column_id = col.column_id " +
                @" INNER JOIN sys.tables t ON ind.object_id = t.object_id " +
                @" WHERE t.name = @table_nm AND col.name = @column_nm AND ind.is_unique_constraint = 0 ", p1);

            while (!dataSet.Eof)
            {
                result.Add(dataSet.Fields.GetValue(0).ToString());
                dataSet.MoveNext();
            }
            return result;
        }

        /// <summary>
        /// Same scheme with the prefix "un" for new unique constraints.
        /// </summary>
        public override string GetNewUConstrName()
        {
            string uConstrName = this.GetNextSequenceValue("name", "DB Constraint Number");
            if (!string.IsNullOrEmpty(uConstrName))
            {
                uConstrName = "un" + uConstrName;
                if ((Strings.Len(uConstrName) > 30))
                {
                    throw new InnovatorDatabaseException(("GetNewUConstrName: unique constraint name is too long (" + uConstrName + ")."));
                }
            }
            return uConstrName;
        }

        /// <summary>
        /// Foreign keys and default constraints share one lookup that differs only in the
        /// sysobjects TYPE letter: F here and D in GetExistentDefConstrName.
        /// </summary>
        public override string GetExistentFKName(string tableName, string columnName)
        {
            return this._GetExistentFKName(tableName, columnName, "F");
        }

        public override string GetExistentDefConstrName(string tableName, string columnName)
        {
            return this._GetExistentFKName(tableName, columnName, "D");
        }

        /// <summary>
        /// Resolves the id of the user table (TYPE U), then the column id from syscolumns, then the
        /// constraint ids tied to that column in sysconstraints, and returns the first constraint
        /// name of the requested type, or an empty string when there is none.
        /// </summary>
        private string _GetExistentFKName(string tableName, string columnName, string type)
        {
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@table_nm", InnovatorDataType.string_, tableName);
            p1.Add("@column_nm", InnovatorDataType.string_, columnName);
            p1.Add("@type1", InnovatorDataType.string_, "U");
            p1.Add("@type2", InnovatorDataType.string_, type);
            const string SQL_SELECT = @"DECLARE @tableID int;
SELECT @tableID=[ID] FROM [sysobjects] WHERE [NAME]=@table_nm AND [TYPE]=@type1;
SELECT [NAME] AS [resName] FROM [sysobjects]
WHERE
 [ID] IN (
     SELECT [CONSTID] FROM [sysconstraints]
     WHERE
      [ID]=@tableID AND
      [COLID]=(SELECT [COLID] FROM [syscolumns] WHERE [ID]=@tableID AND [NAME]=@column_nm)
    ) AND [TYPE]=@type2;";
            InnovatorDataSet dr = this.ExecuteSelectCommand(SQL_SELECT, p1);
            if (!(dr.Eof))
            {
                return Conversions.ToString(dr["resName", ""]);
            }
            return "";
        }

        /// <summary>
        /// Same scheme with the prefix "fk"; the length check uses String.Length instead of
        /// Strings.Len, which gives the same count for non-null text.
        /// </summary>
        public override string GetNewFKName()
        {
            string fkName = this.GetNextSequenceValue("name", "DB Constraint Number");
            if (!string.IsNullOrEmpty(fkName))
            {
                fkName = "fk" + fkName;
                if ((fkName.Length > 30))
                {
                    throw new InnovatorDatabaseException(("GetNewFKName: foreign key name is too long (" + fkName + ")"));
                }
            }
            return fkName;
        }

        /// <summary>
        /// Returns the description twice, as both elements of the array.
        /// </summary>
        [Obsolete("Is not used in server core", false)]
        public override string[] ParseDBError(string errorDescription)
        {
            return new string[] { errorDescription, errorDescription };
        }

        /// <summary>
        /// Returns "[owner]." from the new_object_owner attribute, so "dbo" gives "[dbo].", or an
        /// empty string when the attribute is missing; unlike GetSafeDbObjectName the owner is not
        /// upper-cased.
        /// </summary>
        public override string GetDBObjectOwnerPrefix()
        {
            string result = "";
            string ownerNodeAttr = this.databaseConnectNd.GetAttribute("new_object_owner");
            if (!string.IsNullOrEmpty(ownerNodeAttr))
            {
                result = "[" + ownerNodeAttr + "].";
            }
            return result;
        }

        /// <summary>
        /// Maps an item data type to the SqlDbType used for parameters. Every listed case assigns a
        /// value, so the BigInt initial value is never returned; an unlisted type throws
        /// ArgumentOutOfRangeException rather than falling back as GetSQLType does. Text types map
        /// to NText here although GetSQLType creates NVARCHAR(MAX) columns.
        /// </summary>
        [SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
        internal static SqlDbType GetSqlDbType(InnovatorDataType innDataType)
        {
            SqlDbType result = SqlDbType.BigInt;
            switch (innDataType)
            {
                case InnovatorDataType.image_:
                    result = SqlDbType.NVarChar;
                    break;
                case InnovatorDataType.string_:
                    result = SqlDbType.NVarChar;
                    break;
                case InnovatorDataType.text_:
                    result = SqlDbType.NText;
                    break;
                case InnovatorDataType.integer_:
                    result = SqlDbType.Int;
                    break;
                case InnovatorDataType.float_:
                    result = SqlDbType.Float;
                    break;
                case InnovatorDataType.decimal_:
                    result = SqlDbType.Decimal;
                    break;
                case InnovatorDataType.boolean_:
                    result = SqlDbType.Char;
                    break;
                case InnovatorDataType.list_:
                case InnovatorDataType.filter_list_:
                case InnovatorDataType.color_list_:
                case InnovatorDataType.mv_list_:
                    result = SqlDbType.NVarChar;
                    break;
                case InnovatorDataType.formatted_text_:
                    result = SqlDbType.NText;
                    break;
                case InnovatorDataType.item_:
                    result = SqlDbType.Char;
                    break;
                case InnovatorDataType.date_:
                    result = SqlDbType.DateTime;
                    break;
                case InnovatorDataType.md5_:
                    result = SqlDbType.Char;
                    break;
                case InnovatorDataType.color_:
                    result = SqlDbType.Char;
                    break;
                case InnovatorDataType.ml_string_:
                    result = SqlDbType.NVarChar;
                    break;
                case InnovatorDataType.sequence_:
                    result = SqlDbType.NVarChar;
                    break;
                default:
                    throw new ArgumentOutOfRangeException("innDataType", String.Format(CultureInfo.InvariantCulture, "SQL Server DB Type has no sence for {0} Innovator Data Type", innDataType));
            }
            return result;
        }

        /// <summary>
        /// Fixed parameter sizes for the CHAR-based types, matching the lengths GetSQLType uses: 1
        /// for boolean_, 32 for item_ and md5_, 7 for color_. Every other type returns -1.
        /// </summary>
        internal static int GetSqlDbTypeSize(InnovatorDataType innDataType)
        {
            int result = 0;
            switch (innDataType)
            {
                case InnovatorDataType.boolean_:
                    result = 1;
                    break;
                case InnovatorDataType.item_:
                    result = 32;
                    break;
                case InnovatorDataType.md5_:
                    result = 32;
                    break;
                case InnovatorDataType.color_:
                    result = 7;
                    break;
                default:
                    result = -1;
                    break;
            }
            return result;
        }

        internal override void AddUniquenessHelperFromUniqueConstraint(string tableName)
        {
            string sql = String.Format(CultureInfo.InvariantCulture, "DECLARE @CONSTRAINT_NAME NVarchar(100); \r\nSET @CONSTRAINT_NAME =(SELECT TOP 1 [CONSTRAINT_NAME] FROM INFORMATION_SCHEMA.[TABLE_CONSTRAINTS] \r\nWHERE CONSTRAINT_TYPE='UNIQUE' AND  CONSTRAINT_NAME<>'UC_{0}_ConfigId_Generation' AND [TABLE_NAME]='{0}') \r\nDECLARE @COLUMNS VARCHAR(MAX); SET @COLUMNS ='';\r\nSELECT @COLUMNS = @COLUMNS + COLUMN_NAME + ','\r\nFROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE \r\nWHERE [TABLE_NAME]='{0}' AND CONSTRAINT_NAME= @CONSTRAINT_NAME \r\nIF @COLUMNS <> ''\r\nBEGIN\r\nDECLARE @Sql NVARCHAR(MAX);\r\nSET @Sql = 'ALTER TABLE [{0}] DROP CONSTRAINT ' +  @CONSTRAINT_NAME;\r\nEXEC sp_executesql @Sql;\r\nSET @COLUMNS = @COLUMNS + ' [ARAS:UNIQUENESS_HELPER]'; \r\nSET @Sql = 'ALTER TABLE  [{0}] ADD CONSTRAINT ' + @CONSTRAINT_NAME + ' UNIQUE (' +  @COLUMNS +')';\r\nEXEC sp_executesql @Sql;END", tableName);
            ExecuteSQL(sql);
        }

        /// <summary>
        /// Inverse of AddUniquenessHelperFromUniqueConstraint: collects the constraint's columns
        /// except the helper column, drops the constraint and recreates it after LEFT removes the
        /// trailing comma, so "A,B," becomes "A,B".
        /// </summary>
        internal override void DropUniquenessHelperFromUniqueConstraint(string tableName)
        {
            string sql = String.Format(CultureInfo.InvariantCulture, "DECLARE @CONSTRAINT_NAME NVarchar(100); \r\nSET @CONSTRAINT_NAME =(SELECT TOP 1 [CONSTRAINT_NAME] FROM INFORMATION_SCHEMA.[TABLE_CONSTRAINTS] \r\nWHERE CONSTRAINT_TYPE='UNIQUE' AND  CONSTRAINT_NAME<>'UC_{0}_ConfigId_Generation' AND [TABLE_NAME]='{0}') \r\nDECLARE @COLUMNS VARCHAR(MAX); SET @COLUMNS ='';\r\nSELECT @COLUMNS = @COLUMNS + COLUMN_NAME + ','\r\nFROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE \r\nWHERE [TABLE_NAME]='{0}' AND CONSTRAINT_NAME= @CONSTRAINT_NAME AND [COLUMN_NAME]<>'ARAS:UNIQUENESS_HELPER'\r\nIF @COLUMNS <> ''\r\nBEGIN\r\nDECLARE @Sql NVARCHAR(MAX);\r\nSET @Sql = 'ALTER TABLE [{0}] DROP CONSTRAINT ' +  @CONSTRAINT_NAME;\r\nEXEC sp_executesql @Sql;\r\nSET @COLUMNS = LEFT(@COLUMNS, LEN(@COLUMNS) - 1)\r\nSET @Sql = 'ALTER TABLE  [{0}] ADD CONSTRAINT ' + @CONSTRAINT_NAME + ' UNIQUE (' +  @COLUMNS +')';\r\nEXEC sp_executesql @Sql;END", tableName);
            ExecuteSQL(sql);
        }

        /// <summary>
        /// Creates an alias type; sqlType and allowNull are appended as SQL text, so ("IdType",
        /// "CHAR(32)", "NOT NULL") gives CREATE TYPE [IdType] FROM CHAR(32) NOT NULL. The type name
        /// is bracketed but not upper-cased.
        /// </summary>
        internal override void CreateUserDefinedDataType(string typeName, string sqlType, string allowNull)
        {
            this.ExecuteSQL("CREATE TYPE [" + typeName + "] FROM " + sqlType + " " + allowNull);
        }

        /// <summary>
        /// Replaces an alias type that functions and procedures may depend on. Under an exclusive
        /// application lock, the batch copies the definitions of routines using the type as a
        /// parameter or column type, drops them, drops and recreates the type, then executes the
        /// saved definitions to recreate them, and finally releases the lock; a type that does not
        /// exist yet is simply created. sp_getapplock's default lock owner is the transaction, so
        /// the batch needs an open transaction.
        /// </summary>
        internal override void AlterUserDefinedDataType(string typeName, string sqlType, string allowNull)
        {
            string sql = String.Format(CultureInfo.InvariantCulture, "EXEC Sp_getapplock \r\n  @Resource = 'Locker for IR-015461', \r\n  @LockMode = 'Exclusive'\r\nIF EXISTS (SELECT [NAME] \r\n           FROM   [SYS].[TYPES] \r\n           WHERE  [NAME] = '{0}') \r\n  BEGIN \r\n      DECLARE @ROUTINES_TABLE TABLE( \r\n        ROUTINE_DEFINITION NVARCHAR(MAX), \r\n        ROUTINE_NAME       NVARCHAR(128), \r\n        ROUTINE_TYPE       NVARCHAR(20)) \r\n \r\n      INSERT @ROUTINES_TABLE \r\n      SELECT SSM.[DEFINITION], \r\n             RTN.[ROUTINE_NAME], \r\n             RTN.[ROUTINE_TYPE] \r\n      FROM   INFORMATION_SCHEMA.ROUTINES AS RTN \r\n             INNER JOIN INFORMATION_SCHEMA.PARAMETERS AS PRN \r\n               ON RTN.[SPECIFIC_NAME] = PRN.[SPECIFIC_NAME] \r\n             INNER JOIN SYS.OBJECTS AS SO \r\n               ON RTN.[ROUTINE_NAME] = SO.[NAME] \r\n             INNER JOIN SYS.SQL_MODULES AS SSM \r\n               ON SO.[OBJECT_ID] = SSM.[OBJECT_ID] \r\n      WHERE  PRN.USER_DEFINED_TYPE_NAME = '{0}' \r\n      INSERT @ROUTINES_TABLE \r\n      SELECT SSM.[DEFINITION], \r\n             RTN.[ROUTINE_NAME], \r\n             RTN.[ROUTINE_TYPE] \r\n      FROM   INFORMATION_SCHEMA.ROUTINES AS RTN \r\n             INNER JOIN INFORMATION_SCHEMA.COLUMN_DOMAIN_USAGE AS CDU \r\n               ON RTN.[ROUTINE_NAME] = CDU.[TABLE_NAME] \r\n             INNER JOIN SYS.OBJECTS AS SO \r\n               ON RTN.[ROUTINE_NAME] = SO.[NAME] \r\n             INNER JOIN SYS.SQL_MODULES AS SSM \r\n               ON SO.[OBJECT_ID] = SSM.[OBJECT_ID] \r\n      WHERE  CDU.DOMAIN_NAME = '{0}' \r\n      DECLARE ROUTINES_CURSOR CURSOR FOR \r\n        SELECT DISTINCT * \r\n        FROM   @ROUTINES_TABLE \r\n \r\n      OPEN ROUTINES_CURSOR \r\n      DECLARE @ROUTINE_DEFINITION NVARCHAR(MAX) \r\n      DECLARE @ROUTINE_NAME NVARCHAR(128) \r\n      DECLARE @ROUTINE_TYPE NVARCHAR(20) \r\n      FETCH NEXT FROM ROUTINES_CURSOR INTO @ROUTINE_DEFINITION, @ROUTINE_NAME, @ROUTINE_TYPE \r\n      WHILE @@FETCH_STATUS = 0 \r\n        BEGIN \r\n            DECLARE @Sql NVARCHAR(200) \r\n            IF @ROUTINE_TYPE = 'FUNCTION' \r\n              BEGIN \r\n                  SET @Sql='DROP FUNCTION ' + @ROUTINE_NAME \r\n              END \r\n            ELSE \r\n              BEGIN \r\n                  SET @Sql='DROP PROCEDURE ' + @ROUTINE_NAME \r\n              END \r\n            EXEC Sp_executesql @sql \r\n            FETCH NEXT FROM ROUTINES_CURSOR INTO @ROUTINE_DEFINITION, @ROUTINE_NAME, @ROUTINE_TYPE \r\n        END \r\n      CLOSE ROUTINES_CURSOR \r\n      DROP TYPE [{0}] \r\n      CREATE TYPE [{0}] FROM {1} {2} \r\n      OPEN ROUTINES_CURSOR \r\n      FETCH NEXT FROM ROUTINES_CURSOR INTO @ROUTINE_DEFINITION, @ROUTINE_NAME, @ROUTINE_TYPE \r\n      WHILE @@FETCH_STATUS = 0 \r\n        BEGIN \r\n            EXEC Sp_executesql @ROUTINE_DEFINITION \r\n            FETCH NEXT FROM ROUTINES_CURSOR INTO @ROUTINE_DEFINITION, @ROUTINE_NAME, @ROUTINE_TYPE \r\n        END \r\n      CLOSE ROUTINES_CURSOR \r\n      DEALLOCATE ROUTINES_CURSOR \r\n  END \r\nELSE \r\n  CREATE TYPE [{0}] FROM {1} {2}\r\nEXEC Sp_releaseapplock @Resource = 'Locker for IR-015461' ", typeName, sqlType, allowNull);
            InnovatorDBCommandParameterCollection p1 = new InnovatorDBCommandParameterCollection();
            p1.Add("@type_name", InnovatorDataType.string_, typeName);
            ExecuteSQL(sql, p1);
        }

        /// <summary>
        /// The IF EXISTS guard makes dropping an absent type a no-op.
        /// </summary>
        internal override void DropUserDefinedDataType(string typeName)
        {
            string sql = String.Format(CultureInfo.InvariantCulture, "IF EXISTS ( SELECT [NAME] FROM [SYS].[TYPES] WHERE [NAME]='{0}' ) BEGIN DROP TYPE [{0}] END ", typeName);
            ExecuteSQL(sql);
        }

        /// <summary>
        /// Adds UNIQUE (CONFIG_ID, GENERATION) under a name built from the raw table name, so table
        /// "Doc" gives UC_Doc_ConfigId_Generation; GetExistentUConstrName and the uniqueness-helper
        /// scripts recognise and skip this name.
        /// </summary>
        internal override void AddVersionUniqueConstraint(string tableName)
        {
            string sql = String.Format(CultureInfo.InvariantCulture, "ALTER TABLE {0} ADD CONSTRAINT UC_{1}_ConfigId_Generation UNIQUE ([CONFIG_ID], [GENERATION])", GetSafeDbObjectName(tableName), tableName);
            ExecuteSQL(sql);
        }

        /// <summary>
        /// Drops the constraint named the same way as in AddVersionUniqueConstraint.
        /// </summary>
        internal override void DropVersionUniqueConstraint(string tableName)
        {
            string sql = String.Format(CultureInfo.InvariantCulture, "ALTER TABLE {0} DROP CONSTRAINT UC_{1}_ConfigId_Generation", GetSafeDbObjectName(tableName), tableName);
            ExecuteSQL(sql);
        }

        /// <summary>
        /// With true, closes the connection through CloseConnection, which also reverts the
        /// impersonation, and drops the reference; with false, or once the reference is already
        /// null, it does nothing.
        /// </summary>
        [SuppressMessage("Microsoft.Usage", "CA2213:DisposableFieldsShouldBeDisposed", MessageId = "_connection")]
        protected virtual void Dispose(bool disposing)
        {
            if (disposing && this._connection != null)
            {
                this.CloseConnection();
                this._connection = null;
            }
        }

        #region Obsolete methods

        /// <summary>
        /// Fills the DataSet through ExecuteSelectNative and wraps errors with the query text
        /// appended.
        /// </summary>
        [Obsolete("Use ExecuteSelectCommand instead ", false)]
        public override InnovatorDataSet ExecuteSelect(string selectQuery)
        {
            try
            {
                return new InnovatorDataSet(this.ExecuteSelectNative(selectQuery));
            }
            catch (System.Exception ex)
            {
                throw new InnovatorDatabaseException((ex.Message + " in SQL: " + selectQuery), ex);
            }
        }

        /// <summary>
        /// Converts the type name with DataTypesConverter and delegates to the two-argument sqlCast
        /// overload.
        /// </summary>
        [Obsolete("Do not use in server core", false)]
        public override string sqlCast(string data, string innovatorType)
        {
            return this.sqlCast(data, DataTypesConverter.StringToInnDataTypes(innovatorType));
        }

        /// <summary>
        /// Takes the column definition as ready SQL text instead of building it from
        /// InnovatorDBColumn; a missing table makes it a no-op.
        /// </summary>
        [Obsolete("Do not use in server core. Should be here caz of using in pathces in build procedure.", false)]
        public override void AddColumn(string tableName, string columnName, string columnDefinition)
        {
            // If Table with tableName does not exist, then ignore this method.
            if ((this.TableExists(tableName) == false))
            {
                return;
            }
            string sql = "ALTER TABLE " + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + " ADD " + InnovatorSQLServerDatabase.GetSafeDbObjectName(columnName) + " " + columnDefinition;
            this.ExecuteSQL(sql);
        }

        /// <summary>
        /// Inserts one row through a DataAdapter and SqlCommandBuilder. A SELECT of the key columns
        /// with WHERE 1 = 0 returns no rows but gives the adapter the column schema, from which the
        /// builder generates the INSERT that Update runs. Duplicate key errors are translated as in
        /// ExecuteSQL(InnovatorDBCommand); other SqlExceptions are rethrown unchanged rather than
        /// wrapped.
        /// </summary>
        [Obsolete("Use InsertOneRowParametrized instead.", false)]
        public override void InsertOneRow(string tableName, ref Hashtable passedHashtable)
        {
            if (tableName == null)
            {
                throw new System.ArgumentNullException("tableName");
            }
            if (passedHashtable == null)
            {
                throw new System.ArgumentNullException("passedHashtable");
            }
            Hashtable hashtable = passedHashtable;
            // An empty Hashtable returns here, which also keeps the Length - 2 below from going
            // negative.
            if ((hashtable.Count == 0))
            {
                return;
            }
            object key = null;
            StringBuilder sql = new StringBuilder();
            IEnumerator hashKeysEnumerator = hashtable.Keys.GetEnumerator();
            while (hashKeysEnumerator.MoveNext())
            {
                key = hashKeysEnumerator.Current;
                string keyName = Conversions.ToString(key);
                sql.Append(keyName);
                sql.Append(", ");
            }
            // ToString(0, Length - 2) cuts the final ", ", so keys id and title give " SELECT id,
            // title FROM [DOC] WHERE 1 = 0". The keys enter the select list as written, without
            // brackets.
            string selectSql = " SELECT " + sql.ToString(0, checked(sql.Length - 2)) + " FROM " + InnovatorSQLServerDatabase.GetSafeDbObjectName(tableName) + " WHERE 1 = 0";
            SqlCommand command = this.CreateSqlCommand(selectSql, System.Data.CommandType.Text);
            SqlDataAdapter dataAdapter = new SqlDataAdapter(command);
            try
            {
                DataSet dataSet = CreateDataSet();
                try
                {
                    dataAdapter.Fill(dataSet);
                    SqlCommandBuilder commandBuilder = new SqlCommandBuilder(dataAdapter);
                    try
                    {
                        // The quote characters make the generated INSERT bracket its column names.
                        commandBuilder.QuotePrefix = "[";
                        commandBuilder.QuoteSuffix = "]";
                        DataTable tab = dataSet.Tables[0];
                        DataRow rowToInsert = tab.NewRow();
                        IEnumerator curCmdParamEnumerator = hashtable.Keys.GetEnumerator();
                        try
                        {
                            while (curCmdParamEnumerator.MoveNext())
                            {
                                key = curCmdParamEnumerator.Current;
                                string keyName = Conversions.ToString(key);
                                // Values are assigned by column name, so the Hashtable's
                                // enumeration order does not matter.
                                rowToInsert[keyName] = hashtable[keyName];
                            }
                        }
                        finally
                        {
                            IDisposable disposable = curCmdParamEnumerator as IDisposable;
                            if (disposable != null)
                            {
                                disposable.Dispose();
                            }
                        }
                        tab.Rows.Add(rowToInsert);
                        try
                        {
                            dataAdapter.Update(dataSet);
                        }
                        catch (SqlException ex)
                        {
                            //Throw DBUniqueConstraintViolationException exception  if Unique Constrain Violation occurs.
                            //Throw DBPrimaryKeyConstraintViolationException exception  if PRIMARY KEY constraint violation  occurs.
                            if (ex.Number == Aras.Server.Core.InnovatorSQLServerDatabase.ViolationOfSomeConstraintCannotInsertDuplicate)
                            {
                                string exText = ex.Message;
                                Regex reEx = new Regex("^.*UNIQUE KEY.*$", RegexOptions.Singleline);
                                if ((reEx.IsMatch(exText) == true))
                                {
                                    throw new DBUniqueConstraintViolationException(ex);
                                }
                                //when PRIMARY KEY violated
                                reEx = new Regex("^.*PRIMARY KEY.*$", RegexOptions.Singleline);
                                if ((reEx.IsMatch(exText) == true))
                                {
                                    throw new DBPrimaryKeyConstraintViolationException(ex);
                                }
                            }
                            throw;
                        }
                    }
                    finally
                    {
                        if (commandBuilder != null)
                        {
                            commandBuilder.Dispose();
                        }
                    }
                }
                finally
                {
                    if (dataSet != null)
                    {
                        dataSet.Dispose();
                    }
                }
            }
            finally
            {
                if (dataAdapter != null)
                {
                    dataAdapter.Dispose();
                }
            }
        }

        /// <summary>
        /// Updates the single row selected by whereCond. The SELECT lists the keys as bracketed
        /// columns plus [ID] when there is no "id" key, because SqlCommandBuilder needs key
        /// information to generate an UPDATE and CreateTable makes id the primary key. More than
        /// one matching row throws InnovatorDatabaseException; no matching row makes tab.Rows[0]
        /// throw IndexOutOfRangeException.
        /// </summary>
        [Obsolete("Do not use in server core.", false)]
        public override void UpdateOneRow(string tableName, string whereCond, ref Hashtable passedHashtable)
        {
            if (tableName == null)
            {
                throw new System.ArgumentNullException("tableName");
            }
            if (whereCond == null)
            {
                throw new System.ArgumentNullException("whereCond");
            }
            if (passedHashtable == null)
            {
                throw new System.ArgumentNullException("passedHashtable");
            }
            Hashtable hashtable = passedHashtable;
            if ((hashtable.Count == 0))
            {
                return;
            }
            string sql = "";
            object key = null;
            IEnumerator hashKeysEnumerator = hashtable.Keys.GetEnumerator();
            while (hashKeysEnumerator.MoveNext())
            {
                key = hashKeysEnumerator.Current;
                string keyName = Conversions.ToString(key);
                if ((Operators.CompareString(sql, "", false) != 0))
                {
                    sql = (sql + ", ");
                }
                sql = (sql + InnovatorSQLServerDatabase.GetSafeDbObjectName(keyName));
            }
            if (!(hashtable.Contains("id")))
            {
                sql = (sql + ", [ID]");
            }
            // whereCond is appended as SQL text after the table name, so it must carry the WHERE
            // keyword itself.
            string selectSql = "SELECT " + sql + " FROM " + this.GetTableName(tableName) + " " + whereCond + " /*(IR-012208) UpdateOneRow marker*/";
            SqlCommand command = this.CreateSqlCommand(selectSql, System.Data.CommandType.Text);
            SqlDataAdapter dataAdapter = new SqlDataAdapter(command);
            try
            {
                DataSet dataSet = CreateDataSet();
                try
                {
                    dataAdapter.Fill(dataSet);
                    SqlCommandBuilder commandBuilder = new SqlCommandBuilder(dataAdapter);
                    try
                    {
                        commandBuilder.QuotePrefix = "[";
                        commandBuilder.QuoteSuffix = "]";
                        DataTable tab = dataSet.Tables[0];
                        if ((tab.Rows.Count > 1))
                        {
                            throw new InnovatorDatabaseException(("UpdateOneRow error: SELECT return more then one row in SQL: " + selectSql));
                        }

                        DataRow row = tab.Rows[0];
                        IEnumerator hashKeysEnumerator2 = hashtable.Keys.GetEnumerator();
                        try
                        {
                            while (hashKeysEnumerator2.MoveNext())
                            {
                                key = hashKeysEnumerator2.Current;
                                string keyName = Conversions.ToString(key);
                                row[keyName] = hashtable[keyName];
                            }
                        }
                        finally
                        {
                            IDisposable disposable = hashKeysEnumerator2 as IDisposable;
                            if (disposable != null)
                            {
                                disposable.Dispose();
                            }
                        }
                        try
                        {
                            dataAdapter.Update(dataSet);
                        }
                        catch (SqlException ex)
                        {
                            //Throw DBUniqueConstraintViolationException exception  if Unique Constrain Violation occurs.
                            if (ex.Number == Aras.Server.Core.InnovatorSQLServerDatabase.ViolationOfSomeConstraintCannotInsertDuplicate)
                            {
                                // Only unique-key violations are translated here; a primary key
                                // violation, like any other SqlException, is rethrown unchanged.
                                string exText = ex.Message;
                                Regex reEx = new Regex("^.*UNIQUE KEY.*$", RegexOptions.Singleline);

                                if ((reEx.IsMatch(exText) == true))
                                {
                                    throw new DBUniqueConstraintViolationException(ex);
                                }
                            }
                            throw;
                        }
                    }
                    finally
                    {
                        if (commandBuilder != null)
                        {
                            commandBuilder.Dispose();
                        }
                    }
                }
                finally
                {
                    if (dataSet != null)
                    {
                        dataSet.Dispose();
                    }
                }
            }
            finally
            {
                if (dataAdapter != null)
                {
                    dataAdapter.Dispose();
                }
            }
        }
        #endregion

        #endregion
    }
}
