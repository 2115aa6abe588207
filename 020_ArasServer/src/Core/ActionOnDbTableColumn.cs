namespace Aras.Server.Core
{
    /// <summary>
    /// Whether a column definition is built for ADD or for ALTER COLUMN.
    /// </summary>
    internal enum ActionOnDbTableColumn
    {
        Add,
        Alter
    }
}
