/*
 * Describes one table column for the database layer's AddColumn and AlterColumn calls. The
 * constructor sets only the name and data type, and the nullable ints stay null unless they are
 * assigned.
 */
namespace Aras.Server.Core
{
    using System;

    internal class InnovatorDBColumn
    {
        internal string Name;
        internal InnovatorDataType DataType;
        internal int? StoredLength;
        internal string Precision;
        internal int? Scale;
        internal string DefaultValue;
        internal Boolean Nullable;
        internal string Collation;

        internal InnovatorDBColumn(String columnName, InnovatorDataType columnType)
        {
            Name = columnName;
            DataType = columnType;
        }

    }
}
