/*
 * Bundles a column name with a SQL clause and the parameter collection that clause refers to.
 */
namespace Aras.Server.Core
{
    using System;

    internal sealed class InnovatorDBColumnClause
    {
        internal String ColumnName;
        internal String SQLClause;
        internal InnovatorDBCommandParameterCollection SQLClauseParameters;

        internal InnovatorDBColumnClause(String columnName, String sqlClause, InnovatorDBCommandParameterCollection sqlClauseParameters)
        {
            // Rejects a null or empty column name, a null or empty clause, and a null parameter
            // collection; an empty parameter collection is accepted.
            if(String.IsNullOrEmpty(columnName) || String.IsNullOrEmpty(sqlClause) || sqlClauseParameters == null)
            {
                throw new ArgumentException("InnovatorDBColumnClause constructor arguments.");
            }

            ColumnName = columnName;
            SQLClause = sqlClause;
            SQLClauseParameters = sqlClauseParameters;
        }
    }
}
