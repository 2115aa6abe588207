namespace Aras.Workflow
{
    /// <summary>
    /// Text pieces the workflow code builds its SQL with.
    /// </summary>
    internal static class FieldNames
    {
        internal const string CRLF = "\r\n";
    }
}
