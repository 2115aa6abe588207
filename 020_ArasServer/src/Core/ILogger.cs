namespace Aras.Server.Core
{
    /// <summary>
    /// The debug log of the server.
    /// </summary>
    internal interface ILogger
    {
        void debuglog(string reason, object msg);

        /// <summary>
        /// True when the debug log is on.
        /// </summary>
        bool debuglogp();
    }
}
