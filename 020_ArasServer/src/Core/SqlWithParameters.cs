/*
 * Pairs a SQL text with the parameter collection its placeholders refer to, so the two travel
 * together.
 */
namespace Aras.Server.Core
{
    internal class SqlWithParameters
    {
        internal string Sql;
        internal InnovatorDBCommandParameterCollection Parameters;

        internal SqlWithParameters(string sql, InnovatorDBCommandParameterCollection parameters)
        {
            this.Sql = sql;
            this.Parameters = parameters;
        }
    }
}
