namespace Aras.Server.Core
{
    /// <summary>
    /// How versioned references are floated to the newest generation: through SQL statements, through
    /// AML requests, or the default clause that keeps the rows that must not float.
    /// </summary>
    internal enum FloatMode
    {
        Default,
        SQL,
        AML
    }
}
