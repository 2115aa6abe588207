/*
 * Holds a named, typed value for a command. The two-argument constructor leaves Value null, which
 * the SQL Server command sends as DBNull.
 */
namespace Aras.Server.Core
{
    using System;

    internal sealed class InnovatorDBCommandParameter
    {
        internal String Name;
        internal InnovatorDataType DataType;
        internal object Value;

        internal InnovatorDBCommandParameter(String name, InnovatorDataType dataType)
        {
            Name = name;
            DataType = dataType;
        }

        internal InnovatorDBCommandParameter(String name, InnovatorDataType dataType, object value)
        {
            Name = name;
            DataType = dataType;
            Value = value;
        }
    }
}
