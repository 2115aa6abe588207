namespace Aras.Server.Core
{
    /// <summary>
    /// Messages of errors that are meant for developers, not translated.
    /// </summary>
    internal static class InformationalStrings
    {
        internal const string UnsuccessTableOrColumnNameCannotEmpty = "Table name and column name cannot be empty.";
    }
}
