/*
 * Manages the database connections of one server call context and runs a set of direct SQL
 * operations on them. InitDataBase reads the requested database name, closes any earlier
 * connections, builds a fresh ActiveDatabases registry and stores the new connection in
 * InnDatabase. Later methods read InnDatabase, so this initialization must run first. Connections
 * obtained with activation are registered in ActiveDatabases, which CommitTransactions,
 * RollbackDBTransactions and CloseDBConnections all walk, and Dispose closes them. The other
 * members build SQL on physical table names from GetTableName, write results or errors into
 * response XML documents, rebuild unique constraints from keyed properties, and escape strings for
 * literals and LIKE patterns.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Xml;

using Aras.Server.Security;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
  /// <summary>
  /// Class to work with database.
  /// </summary>
#pragma warning disable 618, 612
  public class DB : CCProxy, IDatabase, IDisposable
#pragma warning restore 612, 618
  {
    /// <summary>
    /// Only code in the same assembly can create an instance; the call context goes to the CCProxy
    /// base, through which CCO and the helpers used below are reached.
    /// </summary>
    internal DB(CallContext callContext) : base(callContext)
    {
    }

    /// <summary>
    /// Database Name specified by user or session
    /// </summary>
    public string DatabaseName;

    /// <summary>
    /// Database Connection Type
    /// </summary>
    public string DatabaseConnectType;

    /// <summary>
    /// All Active Databases
    /// </summary>
    public Dictionary<InnovatorDatabase, int> ActiveDatabases;

    /// <summary>
    /// Current active Database
    /// </summary>
    public InnovatorDatabase InnDatabase;

    /// <summary>
    /// Sets up the connection for this request from the DATABASE request variable. Any failure
    /// while setting up is rethrown as InnovatorServerException with the inner message appended.
    /// After that, a set application failure flag or a null InnDatabase rolls back transactions and
    /// throws. Only on success is the name stored in the session.
    /// </summary>
    internal void InitDataBase()
    {
      // The requested name is traced before setup, so it is logged even when setup throws.
      CCO.ContextII.WriteTrace("InitGlobalDBVariables", CCO.Utilities.HTTP_GETVAR("DATABASE"));
      try
      {
        CCO.DB.InitGlobalDBVariablesOrThrowException(CCO.Utilities.HTTP_GETVAR("DATABASE"));
      }
      catch (Exception ex)
      {
        // The original exception is kept as the inner exception, so the cause stays available to
        // callers.
        throw new InnovatorServerException("The Database is not available:" + ex.Message, ex);
      }

      // This check comes after the connection is made; the flag and the reason are read from
      // application state, not from this call.
      if (Conversions.ToBoolean(CCO.ApplicationII["Init failed"]))
      {
        CCO.Utilities.RollbackTransactionsAndThrowException("Initialization of Application Failed.\r\n" + Conversions.ToString(CCO.ApplicationII["Fail Reason"]));
      }
      else if (CCO.DB.InnDatabase == null)
      {
        // Reached when the name has no database entry in the server configuration, because
        // GetDatabaseOrThrowException then returns null instead of throwing.
        CCO.Utilities.RollbackTransactionsAndThrowException(CCO.DB.DatabaseConnectType + " Database Name Or Database Description Is Wrong.\r\n(Check your request and server configuration file)");
      }

      // Stored last, so the session only records a name whose setup got this far.
      CCO.SessionII["DatabaseName"] = CCO.DB.DatabaseName;
    }

    /// <summary>
    /// Boolean form of the setup: any exception, such as a failed connection open, gives false. A
    /// name without a configuration entry still gives true, with InnDatabase left null.
    /// </summary>
    public bool InitGlobalDBVariables(string dbName)
    {
      try
      {
        InitGlobalDBVariablesOrThrowException(dbName);
      }
      catch (Exception)
      {
        return false;
      }

      return true;
    }

    private void InitGlobalDBVariablesOrThrowException(string dbName)
    {
      // Order matters here. Earlier connections are closed and cleared first. A new registry is
      // then created before GetDatabase runs, because its activation step adds to ActiveDatabases
      // and would fail on a null dictionary.
      this.CloseDBConnections();
      ActiveDatabases = new Dictionary<InnovatorDatabase, int>();

      // DatabaseName must be set before GetDatabase, because GetDatabaseOrThrowException looks up
      // the configuration by this field.
      this.DatabaseName = dbName;
      this.InnDatabase = this.GetDatabase();
    }

    /// <summary>
    /// Get a Database using flag Default value is 3. Get a connection and add in the available databases.
    /// </summary>
    /// <returns><see cref="T:InnovatorDatabase" />.</returns>
    public InnovatorDatabase GetDatabase()
    {
      // Same as flag 3: the connection is opened and registered in ActiveDatabases. Unlike
      // GetDatabase(int), exceptions are passed on to the caller.
      return GetDatabaseOrThrowException(DatabaseGetType.ActivateAndOpen);
    }

    /// <summary>
    /// Gets the database.
    /// </summary>
    /// <param name="flag">The flag.</param>
    /// <returns><see cref="InnovatorDatabase" /> or null.</returns>
    public InnovatorDatabase GetDatabase(int flag)
    {
      // Bit 1 asks for activation and bit 2 for an open connection. For example, flag 3 maps to
      // ActivateAndOpen, 2 to OpenConnection, 1 to ActivateDatabase and 0 or 4 to None, since
      // higher bits are ignored.
      var activate = Conversions.ToBoolean(flag & 1);
      var openConnection = Conversions.ToBoolean(flag & 2);

      try
      {
        if (activate && openConnection)
        {
          return this.GetDatabaseOrThrowException(DatabaseGetType.ActivateAndOpen);
        }

        if (activate)
        {
          return this.GetDatabaseOrThrowException(DatabaseGetType.ActivateDatabase);
        }

        if (openConnection)
        {
          return this.GetDatabaseOrThrowException(DatabaseGetType.OpenConnection);
        }

        return this.GetDatabaseOrThrowException(DatabaseGetType.None);
      }
      catch (Exception)
      {
        // Any failure is swallowed and returned as null, the same value returned when the name has
        // no configuration, so callers cannot tell the two apart.
        return null;
      }
    }

    /// <summary>
    /// Creates a connection from the configuration entry for DatabaseName and returns null, without
    /// touching ActiveDatabases, when there is none. OpenConnection and ActivateAndOpen open the
    /// connection; ActivateDatabase and ActivateAndOpen register it. With None it is only created.
    /// Connections that are not registered are never reached by CloseDBConnections or the
    /// transaction methods, so the caller owns them.
    /// </summary>
    internal InnovatorDatabase GetDatabaseOrThrowException(DatabaseGetType type)
    {
      var dbXml = InnovatorServerConfig.GetServerConfig().GetDbXmlConfig(this.DatabaseName);
      if (dbXml == null)
      {
        return null;
      }

      var added = false;
      InnovatorSQLServerDatabase connection = null;

      try
      {
        connection = new InnovatorSQLServerDatabase(dbXml);
        // The command timeout comes from the session's CommandTimeout operating parameter,
        // converted to an integer.
        connection.CommandTimeout =
          Conversions.ToInteger(
            InnovatorApplication.GetOperatingParameter(CCO.SessionII, "CommandTimeout", "3900"));
        if (type == DatabaseGetType.ActivateAndOpen || type == DatabaseGetType.OpenConnection)
        {
          connection.OpenConnection();
        }

        if (type == DatabaseGetType.ActivateAndOpen || type == DatabaseGetType.ActivateDatabase)
        {
          // The value is the count before adding, so the first registered connection gets 0, the
          // next 1, and so on.
          ActiveDatabases.Add(connection, ActiveDatabases.Count);
          added = true;
        }
      }
      catch (Exception)
      {
        // On failure the partly built connection is disposed and, if it was already registered,
        // removed again so the registry does not keep it; the original exception is then rethrown.
        if (connection != null)
        {
          connection.Dispose();
          if (added)
          {
            ActiveDatabases.Remove(connection);
          }
        }
        throw;
      }

      return connection;
    }

    /// <summary>
    /// Commits all active Database Connection Transactions
    /// </summary>
    public void CommitTransactions()
    {
      // Only registered connections are visited, and only those whose HasActiveTransaction is true
      // are committed; the others are left as they are.
      InnovatorDatabase innDatabaseConn = null;
      foreach (InnovatorDatabase innDatabaseConnTmp in this.ActiveDatabases.Keys)
      {
        innDatabaseConn = innDatabaseConnTmp;
        if (innDatabaseConn.HasActiveTransaction)
        {
          innDatabaseConn.CommitTransaction();
        }
      }
    }

    /// <summary>
    /// Rollback open database transaction. If only one connection is open try internal C# transaction constuct
    /// </summary>
    public void RollbackDBTransactions()
    {
      // Same walk as CommitTransactions: only registered connections with an active transaction
      // are rolled back.
      InnovatorDatabase innDatabaseConn = null;
      foreach (InnovatorDatabase innDatabaseConnTmp in this.ActiveDatabases.Keys)
      {
        innDatabaseConn = innDatabaseConnTmp;
        if (innDatabaseConn.HasActiveTransaction)
        {
          innDatabaseConn.RollbackTransaction();
        }
      }
    }

    /// <summary>
    /// Close all open Database Connections. Called at the end of the operation immediately before End Response to ensure
    /// that all database resources are free.
    /// </summary>
    public void CloseDBConnections()
    {
      // ActiveDatabases is null until the first setup, so nothing happens then. Connections not
      // already closed are closed, and the registry is emptied so later commit or rollback calls
      // find no connections.
      if (this.ActiveDatabases != null)
      {
        foreach (InnovatorDatabase innDatabaseConn in this.ActiveDatabases.Keys)
        {
          if (innDatabaseConn.ConnectionState != System.Data.ConnectionState.Closed)
          {
            innDatabaseConn.CloseConnection();
          }
        }
        this.ActiveDatabases.Clear();
      }
    }

    /// <summary>
    /// Закрывает подключение к базе данных
    /// </summary>
    [SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly")]
    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// With disposing false nothing is released; only the Dispose() path closes the registered
    /// connections.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
      if (disposing)
      {
        this.CloseDBConnections();
      }
    }

    /// <summary>
    /// Generate table name from the from itemtype name
    /// </summary>
    /// <param name="itemTypeName">Item type name</param>
    /// <returns>Table name. </returns>
    [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
    public string GenerateTableName(string itemTypeName)
    {
      return ItemTypeItemTypeInfo.GenerateTableName(itemTypeName);
    }

    /// <summary>
    /// Gets the user aliases.
    /// </summary>
    /// <param name="userId">The user id.</param>
    /// <returns>Comma separated ids of the user's alias identities.</returns>
    public string GetUserAliases(string userId)
    {
      // Runs an Alias query through GetItemInternal and collects the ids of the related Identity
      // items. A null or empty userId falls back to the current user. For example, aliases to
      // identities A and B give "A,B", and no aliases give an empty string.
      var srcDom = this.CreateXMLDocument();
      var resultDom = this.CreateXMLDocument();

      if (string.IsNullOrEmpty(userId))
      {
        userId = this.GetUserID();
      }

      srcDom.LoadXml("<Item type='Alias' select='related_id(id)'>" + "<source_id>" + "</source_id>" + "</Item>");
      // The id is set through InnerText rather than joined into the XML text, so it is escaped as
      // text.
      srcDom.DocumentElement["source_id"].InnerText = userId;

      this.GetItemInternal(srcDom, resultDom);

      // Matches Envelope and Body elements in either the SOAP envelope namespace or no namespace,
      // then follows Result/Item[Alias]/related_id down to the Identity items.
      var resultIdNodes = resultDom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Alias']/related_id/Item[@type='Identity']");
      if (resultIdNodes.Count == 0)
      {
        return "";
      }

      var resultIds = new string[resultIdNodes.Count];
      for (var i = 0; i <= resultIdNodes.Count - 1; i++)
      {
        resultIds[i] = ((XmlElement)resultIdNodes[i]).GetAttribute("id");
      }

      return string.Join(",", resultIds);
    }

    /// <summary>
    /// Gets id, instance data and implementation type of all item types that are not polymorphic.
    /// </summary>
    /// <returns><see cref="T:IInnovatorDataSet" />.</returns>
    internal IInnovatorDataSet GetAllItemTypesFromDatabase()
    {
      // Selects every ItemType row whose implementation_type is not polymorphic, passing the
      // excluded value as a parameter; UnlockAll reads the instance_data and implementation_type
      // columns.
      var strSql = "SELECT id, " + Environment.NewLine
                 + "       instance_data, " + Environment.NewLine
                 + "       implementation_type " + Environment.NewLine
                 + "FROM   " + this.InnDatabase.GetTableName("ItemType") + Environment.NewLine
                 + "WHERE  implementation_type <> @implementation_type ";

      var parameters = new InnovatorDBCommandParameterCollection();
      parameters.Add("@implementation_type", InnovatorDataType.string_, "polymorphic");

      return this.InnDatabase.ExecuteSelectCommand(strSql, parameters);
    }

    /// <summary>
    /// Returns the ID of every row in the item type's table, read through the given connection
    /// rather than InnDatabase. An empty table gives an empty list; otherwise the list is presized
    /// with RowsNumber and filled while the cursor advances.
    /// </summary>
    internal static System.Collections.Generic.IList<string> GetAllItemsFromDatabase(InnovatorDatabase connection, ItemTypeInfo itemType)
    {
      var tableName = connection.GetTableName(itemType.Instance_data);
      var ds = connection.ExecuteSelectCommand("SELECT [ID] FROM " + tableName);

      if (ds.Eof)
      {
        return new List<string>();
      }

      var result = new List<string>(ds.RowsNumber);
      while (!ds.Eof)
      {
        result.Add(Conversions.ToString(ds["id"]));
        ds.MoveNext();
      }
      return result;
    }

    /// <summary>
    /// Unlocks all locked items. Only available to Super Users.
    /// </summary>
    /// <param name="outDom">The out dom.</param>
    internal void UnlockAll(XmlDocument outDom)
    {
      // Fails for any caller who is not a super user, before any SQL runs.
      ISecurityPermissions securityPermissions =
        new Aras.Server.Security.SecurityPermissions();
      securityPermissions.ThrowErrorIfNotSuperUser(
        CCO.ErrorLookup, "unlockAll", true);

      IInnovatorDataSet itemTypes = this.GetAllItemTypesFromDatabase();

      // One slot per item type row. Index i and the dataset cursor move together, so every branch
      // must call MoveNext before it continues.
      var sqls = new string[itemTypes.RowsNumber];
      for (var i = 0; i <= itemTypes.RowsNumber - 1; i++)
      {
        var itemTypeCodeName = Conversions.ToString(itemTypes["instance_data"]);
        var itemTypeImplType = Conversions.ToString(itemTypes["implementation_type"]);

        // SECUREMESSAGE items are left locked, and their slot stays null.
        if (string.Equals("SECUREMESSAGE", itemTypeCodeName))
        {
          itemTypes.MoveNext();
          continue;
        }

        // A federated item type is skipped only when its table is missing, so no UPDATE is issued
        // against a table that does not exist.
        if (string.Equals(
            "federated",
            itemTypeImplType,
            StringComparison.Ordinal)
        && !this.InnDatabase.TableExists(itemTypeCodeName))
        {
          itemTypes.MoveNext();
          continue;
        }

        sqls[i] = "UPDATE " + this.InnDatabase.GetTableName(itemTypeCodeName) + Environment.NewLine
                  + "SET    LOCKED_BY_ID = NULL ";

        itemTypes.MoveNext();
      }

      // All statements run as one batch, and string.Join turns the null slots of skipped types
      // into empty strings. With no item type rows nothing runs, but Ok is still returned.
      if (sqls.Length > 0)
      {
        this.InnDatabase.ExecuteSQL(string.Join("\r\n", sqls));
      }

      this.MakeResponseMessage(outDom, "Ok");
    }

    internal void SetUserWorkingDirectory(XmlDocument itemDom, XmlDocument responseDom)
    {
      // The request item must be present; its id attribute falls back to the current user.
      var user = CCO.XML.GetNotNullRequestItem(itemDom, true);

      var userID = user.GetAttribute("id");
      if (string.IsNullOrEmpty(userID))
      {
        userID = this.GetUserID();
      }

      var workDir = user.GetAttribute("workingDir");
      // A missing or empty workingDir writes an error into responseDom and returns without
      // touching the database.
      if (string.IsNullOrEmpty(workDir))
      {
        var msg = CCO.ErrorLookup.Lookup("SetUserWorkingDirectory_DirectoryNotSpecified");
        XML.SetErrorMessage(
          responseDom, FaultCodes.Aras_GeneralServerFault, msg);
        return;
      }

      var sql = "UPDATE " + this.InnDatabase.GetTableName("USER") + Environment.NewLine
                + "SET    [working_directory] = @wd " + Environment.NewLine
                + "WHERE  [id] = @id ";

      var parameters = new InnovatorDBCommandParameterCollection();

      parameters.Add("@id", InnovatorDataType.item_, userID);
      parameters.Add("@wd", InnovatorDataType.string_, workDir);

      this.InnDatabase.ExecuteSQL(sql, parameters);
      this.MakeResponseMessage(responseDom, "Ok");
    }

    /// <summary>
    /// Gets the user working directory.
    /// </summary>
    /// <param name="itemDom">The item dom.</param>
    /// <param name="responseDom">The response dom.</param>
    [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
    [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
    [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
    public void GetUserWorkingDirectory(ref XmlDocument itemDom, ref XmlDocument responseDom)
    {
      // Forwards to GetUserWorkingDirectoryInternal; the ref parameters are never reassigned.
      this.GetUserWorkingDirectoryInternal(itemDom, responseDom);
    }

    /// <summary>
    /// Selects the listed columns of the row with the given id from the item type's table. Column
    /// names are joined with commas and inserted as given, while the id is passed as a parameter.
    /// If no row is found, ItemNotFoundException is thrown naming the item type and id; otherwise
    /// the dataset is returned for the caller to read.
    /// </summary>
    internal static Core.InnovatorDataSet GetItemInfoFromDatabaseById(
      IInnovatorDatabase innovatorDatabase,
      IErrorLookup errorLookup,
      ItemTypeInfo itemType,
      IList<string> propertiesToSelect,
      string id)
    {
      var strSql = "SELECT "
       + string.Join(",", propertiesToSelect) + " FROM "
       + innovatorDatabase.GetTableName(itemType.Instance_data) + " WHERE [id] = @id";

      var parameters = new InnovatorDBCommandParameterCollection();
      parameters.Add("@id", InnovatorDataType.item_, id);

      var result = innovatorDatabase.ExecuteSelectCommand(strSql, parameters);

      if (result.Eof)
      {
        throw ItemNotFoundException.Create(errorLookup, new FailedItemDetails(itemType.Name, CriteriaType.ItemId, id));
      }

      return result;
    }

    /// <summary>
    /// Same as the id form, but both the WHERE clause and its parameters come from itemCriteria, so
    /// the clause's parameter names must match the collection built from it.
    /// </summary>
    internal static Core.InnovatorDataSet GetItemInfoFromDatabase(
      IInnovatorDatabase innovatorDatabase,
      IErrorLookup errorLookup,
      ItemTypeInfo itemType,
      IList<string> propertiesToSelect,
      ItemCriteria itemCriteria)
    {
      string strSql = "SELECT "
       + string.Join(",", propertiesToSelect) + " FROM "
       + innovatorDatabase.GetTableName(itemType.Instance_data)
       + " WHERE " + itemCriteria.SqlClause;

      var parameters = new InnovatorDBCommandParameterCollection(itemCriteria);

      var result = innovatorDatabase.ExecuteSelectCommand(
        strSql, parameters);

      if (result.Eof)
      {
        throw ItemNotFoundException.Create(errorLookup, new FailedItemDetails(itemType.Name, itemCriteria));
      }

      return result;
    }

    /// <summary>
    /// Like GetItemInfoFromDatabase, but the table is aliased it_table so the permission clause
    /// from StructureBrowser can refer to it, and that clause is joined to the criteria with AND. A
    /// row that exists but fails the permission check is reported as not found, just like a missing
    /// row.
    /// </summary>
    internal static Core.InnovatorDataSet GetItemInfoFromDatabaseWithPermissionsCheck(
      InnovatorDatabase innovatorDatabase,
      ICache cache,
      IVariables variables,
      IErrorLookup errorLookup,
      ItemTypeInfo itemType,
      IList<string> propertiesToSelect,
      ItemCriteria itemCriteria)
    {
      string strSql = "SELECT "
       + string.Join(",", propertiesToSelect) + " FROM "
       + innovatorDatabase.GetTableName(itemType.Instance_data)
       + " it_table WHERE " + itemCriteria.SqlClause;

      var selectedColumns = new List<GetItemProxy.SelectedColumnInfo>();
      var queryDataInfo = new QueryDataInfo(cache, variables, innovatorDatabase, itemType, selectedColumns);

      strSql += " AND ";

      strSql += StructureBrowser.GeneratePermissionsCheckClause(innovatorDatabase, cache as Cache, errorLookup, itemType, "it_table", queryDataInfo);

      // Parameters collected while the permission clause was built are reused, and the criteria
      // parameters are added to the same collection, so one command carries both sets.
      var parameters = queryDataInfo.DbCommandParameters;

      parameters.Add(itemCriteria);

      var result = innovatorDatabase.ExecuteSelectCommand(
        strSql, parameters);

      if (result.Eof)
      {
        throw ItemNotFoundException.Create(errorLookup, new FailedItemDetails(itemType.Name, itemCriteria));
      }

      return result;
    }

    /// <summary>
    /// Reads working_directory for the request item's id, falling back to the current user. A
    /// missing user row and an empty value both write the same internal error into responseDom;
    /// otherwise the value becomes the text of the response body element made by
    /// MakeBordersInternal.
    /// </summary>
    internal void GetUserWorkingDirectoryInternal(XmlDocument itemDom, XmlDocument responseDom)
    {
      var user = CCO.XML.GetNotNullRequestItem(itemDom);
      var userID = user.GetAttribute("id");
      if (string.IsNullOrEmpty(userID))
      {
        userID = this.GetUserID();
      }

      var innovatorDatabase = this.InnDatabase;

      var strSql = "SELECT [working_directory] " + Environment.NewLine
                   + "FROM   " + this.InnDatabase.GetTableName("USER") + Environment.NewLine
                   + "WHERE  [id] = @id ";

      var parameters = new InnovatorDBCommandParameterCollection();
      parameters.Add("@id", InnovatorDataType.item_, userID);

      var _ = innovatorDatabase.ExecuteSelectCommand(
        strSql, parameters);
      var result = "";
      if (!_.Eof)
      {
        result = Conversions.ToString(_[0, ""]);
      }

      if (string.IsNullOrEmpty(result))
      {
        var msg = CCO.ErrorLookup.Lookup("GetUserWorkingDirectory_InternalError");
        XML.SetErrorMessage(
          responseDom, FaultCodes.Aras_GeneralServerFault, msg);
        return;
      }

      var bodyNode = CCProxy.MakeBordersInternal(responseDom);
      bodyNode.InnerText = result;
    }

    /// <summary>
    /// Gets the next sequence.
    /// </summary>
    /// <param name="itemDom">The item dom.</param>
    /// <param name="responseDom">The response dom.</param>
    [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
    [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
    [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
    public void GetNextSequence(ref XmlDocument itemDom, ref XmlDocument responseDom)
    {
      this.GetNextSequenceInternal(itemDom, responseDom);
    }

    /// <summary>
    /// Finds a sequence by id, or by name when no id is given, then asks the database for its next
    /// value. Each failure (neither id nor name, unknown name, empty next value) writes an error
    /// into responseDom and returns; on success the value is written into the response body.
    /// </summary>
    internal void GetNextSequenceInternal(XmlDocument itemDom, XmlDocument responseDom)
    {
      InnovatorDatabase innDatabase = InnDatabase;
      string selQuery = null;
      IInnovatorDataSet results = null;
      var sequence = CCO.XML.GetNotNullRequestItem(itemDom);
      var seqID = sequence.GetAttribute("id");
      var seqNAME = XML.GetNodeElement(sequence, "name");
      if (string.IsNullOrEmpty(seqID) && string.IsNullOrEmpty(seqNAME))
      {
        var msg = CCO.ErrorLookup.Lookup("GetNextSequence_NoNameNoID");
        XML.SetErrorMessage(
          responseDom, FaultCodes.Aras_GeneralServerFault, msg);
        return;
      }

      // An id takes precedence; the name is used only to look up the id when the id attribute is
      // missing or empty.
      if (string.IsNullOrEmpty(seqID))
      {
        selQuery = "SELECT [ID] FROM " + this.InnDatabase.GetTableName("Sequence") + " WHERE [NAME]=@name";
        var parameters = new InnovatorDBCommandParameterCollection();
        parameters.Add("@name", InnovatorDataType.string_, seqNAME);
        results = innDatabase.ExecuteSelectCommand(selQuery, parameters);
        if (results.Eof)
        {
          var msg = CCO.ErrorLookup.Lookup("GetNextSequence_SequenceNotFound", seqNAME);
          XML.SetErrorMessage(
            responseDom, FaultCodes.Aras_GeneralServerFault, msg);
          return;
        }
        seqID = Conversions.ToString(results["id"]);
      }
      var result = innDatabase.GetNextSequenceValue("id", seqID);
      if (string.IsNullOrEmpty(result))
      {
        var msg = CCO.ErrorLookup.Lookup("GetNextSequence_SequenceCorrupted");
        XML.SetErrorMessage(
          responseDom, FaultCodes.Aras_GeneralServerFault, msg);
        return;
      }

      var bodyNode = CCProxy.MakeBordersInternal(responseDom);
      bodyNode.InnerText = result;
    }

    /// <summary>
    /// Clear History. RW.
    /// </summary>
    /// <param name="responseDom">The response dom.</param>
    internal void ClearHistory(XmlDocument responseDom)
    {
      // Only super users may clear history. The server caches are cleared before every row of the
      // HISTORY table is deleted, and the response text is ok.
      ISecurityPermissions securityPermissions = new Aras.Server.Security.SecurityPermissions();
      securityPermissions.ThrowErrorIfNotSuperUser(CCO.ErrorLookup, "ClearHistory", false);
      CCO.Cache.ClearAllServerCaches();
      InnDatabase.ExecuteSQL("DELETE FROM " + this.InnDatabase.GetTableName("HISTORY"));
      MakeResponseMessage(responseDom, "ok");
    }

    /// <summary>
    /// Writes the current user's id as the response message.
    /// </summary>
    internal void GetCurrentUserId(XmlDocument responseDom)
    {
      var currentUserId = this.GetUserID();
      MakeResponseMessage(responseDom, currentUserId);
    }

    /// <summary>
    /// Replaces a table's unique constraint with one built from its keyed properties. Null checks
    /// come first; a null additionalColumns counts as empty, and a table that does not exist is
    /// left alone. The current constraint is dropped. Then the names of properties of itemTypeId
    /// with IS_KEYED set and a data type other than foreign or federated are read, leaving out
    /// propertyToExcludeId when given. If the resulting column list is empty, no new constraint is
    /// added and the table ends up with none.
    /// </summary>
    private static void RebuildUniqueConstraintOnTable(IInnovatorDatabase dbConnection, string itemTypeId, string tableName, string propertyToExcludeId, string additionalColumns)
    {
      if (dbConnection == null)
      {
        throw new ArgumentNullException("dbConnection");
      }

      if (itemTypeId == null)
      {
        throw new ArgumentNullException("itemTypeId");
      }

      if (tableName == null)
      {
        throw new ArgumentNullException("tableName");
      }

      if (additionalColumns == null)
      {
        additionalColumns = "";
      }

      if (!dbConnection.TableExists(tableName))
      {
        return;
      }

      var existentConstraintName = dbConnection.GetExistentUConstrName(tableName);
      var tblPhysicalName = dbConnection.GetTableName(tableName);

      // The current constraint is dropped only when a name comes back for it.
      if (Operators.CompareString(existentConstraintName, "", false) != 0)
      {
        dbConnection.ExecuteSQL("ALTER TABLE " + tblPhysicalName + " DROP CONSTRAINT " + existentConstraintName);
      }

      var strSql = "SELECT [NAME] FROM " + dbConnection.GetTableName("PROPERTY") + " WHERE " 
        + "[SOURCE_ID]=@id AND [IS_KEYED]=@is_keyed " 
        + (!string.IsNullOrEmpty(propertyToExcludeId) ? "AND [ID]<>@prop_id " : "").ToString() 
        + "AND data_type<>@dt1 AND data_type<>@dt2";

      var parameters = new InnovatorDBCommandParameterCollection();
      parameters.Add("@id", InnovatorDataType.item_, itemTypeId);
      parameters.Add("@is_keyed", InnovatorDataType.boolean_, "1");
      parameters.Add("@dt1", InnovatorDataType.string_, "foreign");
      parameters.Add("@dt2", InnovatorDataType.string_, "federated");

      if (!string.IsNullOrEmpty(propertyToExcludeId))
      {
        parameters.Add("@prop_id", InnovatorDataType.item_, propertyToExcludeId);
      }

      var propertyNames = dbConnection.ExecuteSelectCommand(strSql, parameters);
      // The trimmed additionalColumns come first. For example, " col_a " with keyed properties
      // name and code gives "col_a,name,code"; no extra columns and no keyed properties give an
      // empty list.
      var constraintColumns = new System.Text.StringBuilder(additionalColumns.Trim());

      while (!propertyNames.Eof)
      {
        if (constraintColumns.Length > 0)
        {
          constraintColumns.Append(",");
        }
        constraintColumns.Append(Conversions.ToString(propertyNames["name"]));
        propertyNames.MoveNext();
      }

      strSql = constraintColumns.ToString();

      if (strSql.Length > 0)
      {
        // A new constraint name is requested only when a constraint will be created.
        var newConstraintName = dbConnection.GetNewUConstrName();

        // Versionable item types get [aras:uniqueness_helper] appended to the constraint columns;
        // the others use the column list alone.
        var versionableCheckSQL = "SELECT [IS_VERSIONABLE] FROM " + dbConnection.GetTableName("ITEMTYPE") + "WHERE [ID]=@id";
        parameters.Clear();
        parameters.Add("@id", InnovatorDataType.item_, itemTypeId);
        var ds = dbConnection.ExecuteSelectCommand(versionableCheckSQL, parameters);
        var is_versionable = Conversions.ToBoolean(ds["is_versionable"]);

        if (is_versionable)
        {
          dbConnection.ExecuteSQL(string.Format(System.Globalization.CultureInfo.InvariantCulture, "ALTER TABLE {0} ADD CONSTRAINT {1} UNIQUE({2}{3})", tblPhysicalName, newConstraintName, strSql, ", [aras:uniqueness_helper]"));
        }
        else
        {
          dbConnection.ExecuteSQL(string.Format(System.Globalization.CultureInfo.InvariantCulture, "ALTER TABLE {0} ADD CONSTRAINT {1} UNIQUE({2}{3})", tblPhysicalName, newConstraintName, strSql, string.Empty));
        }
      }
    }

    /// <summary>
    /// Rebuilds from the item type's keyed properties with no property excluded and no extra
    /// columns.
    /// </summary>
    internal static void RebuildUniqueConstraintOnTable(IInnovatorDatabase dbConnection, ItemTypeInfo itemType)
    {
      if (itemType == null)
      {
        throw new ArgumentNullException("itemType");
      }

      DB.RebuildUniqueConstraintOnTable(dbConnection, itemType.Id, itemType.Instance_data, "", "");
    }

    /// <summary>
    /// The property's own row is left out of the keyed-property query and its column is supplied
    /// through columnName instead, so it is not listed twice.
    /// </summary>
    internal static void AddToUniqueConstraint(IInnovatorDatabase dbConnection, string itemTypeId, string tableName, string propertyId, string columnName)
    {
      DB.RebuildUniqueConstraintOnTable(dbConnection, itemTypeId, tableName, propertyId, columnName);
    }

    /// <summary>
    /// Leaves out the property's row and adds no columns, so its column drops out of the rebuilt
    /// constraint.
    /// </summary>
    internal static void RemoveFromUniqueConstraint(IInnovatorDatabase dbConnection, string itemTypeId, string tableName, string propertyId)
    {
      DB.RebuildUniqueConstraintOnTable(dbConnection, itemTypeId, tableName, propertyId, "");
    }

    /// <summary>
    /// C# implementation of a double prime escape routine
    /// </summary>
    /// <param name="strIn">String that need to be escaped</param>
    /// <returns>Double prime escaped string</returns>
    internal static string EscapeString(string strIn)
    {
      // Doubles each single quote for use inside a SQL string literal, so it's becomes it''s; null
      // and empty are returned unchanged.
      if (string.IsNullOrEmpty(strIn))
      {
        return strIn;
      }
      return strIn.Replace("'", "''");
    }

    /// <summary>
    /// Escape '[', '_' and '%' characters according to MSSQL rules for LIKE parameters
    /// </summary>
    /// <param name="str">String to escape</param>
    /// <returns>Escaped string</returns>
    internal static string EscapeLikeParameter(string str)
    {
      // The bracket is replaced first; replacing it later would re-escape the brackets added for _
      // and %. For example, 5%_a[ becomes 5[%][_]a[[].
      var retVal = str;
      retVal = retVal.Replace("[", "[[]");
      retVal = retVal.Replace("_", "[_]");
      retVal = retVal.Replace("%", "[%]");
      return retVal;
    }
  }
}
