namespace Aras.Server.Core
{
    /// <summary>
    /// Names of system properties the code refers to.
    /// </summary>
    internal static class SystemPropertyName
    {
        internal const string id = "id";
        internal const string classification = "classification";
    }
}
