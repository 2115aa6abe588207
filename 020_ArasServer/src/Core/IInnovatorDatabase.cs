/*
 * Declares what a server database offers. Select queries return an InnovatorDataSet, and SQL or
 * DDL commands can each take an optional parameter collection. It also gives the dialect's null,
 * now and substring fragments, table and constraint names, sequence values and checks for tables
 * and columns.
 */
using System;

namespace Aras.Server.Core
{
    /// <summary>
    /// A database of the server: runs queries and commands and gives the SQL dialect's names.
    /// </summary>
    public interface IInnovatorDatabase
    {
        InnovatorDataSet ExecuteSelectCommand(string cmdText);

        InnovatorDataSet ExecuteSelectCommand(string cmdText, InnovatorDBCommandParameterCollection cmdParameterCollection);

        int ExecuteSQL(string sql);

        int ExecuteSQL(string cmdText, InnovatorDBCommandParameterCollection cmdParameterCollection);

        /// <summary>
        /// rollbackSql is passed by ref, so the call can replace the caller's string.
        /// </summary>
        bool ExecuteDDL(string sql, ref string rollbackSql);

        string GetTableName(string name);

        string GetTableName(ItemTypeInfo itemType);

        string GetUniqueParameterName(string tableName, string propName, InnovatorDBCommandParameterCollection dbParameters);

        /// <summary>
        /// Both idsList and selectWithParameterName are passed by ref, so the call can change the
        /// caller's strings as well as return its bool.
        /// </summary>
        bool IsIdListStandard(ref string idsList, string dbCmdParameterName, ref string selectWithParameterName);

        string sqlNull();

        string sqlNow();

        string sqlSubstring();

        string ConvertDotNetDateToSqlDate(DateTime dt);

        bool TableExists(string tableName);

        bool TableColumnExists(string tableName, string columnName);

        string GetNextSequenceValue(string criteriaColumn, string criteriaValue);

        string GetNewFKName();

        string GetNewUConstrName();

        string GetExistentUConstrName(string tableName);

        string EngineEdition { get; }

        string DatabaseServerName { get; }
    }
}
