namespace Aras.Server.Core
{
    /// <summary>
    /// What DB does with a new database connection: nothing, open it, add it to the active
    /// databases of the request (committed and closed with it), or both.
    /// </summary>
    internal enum DatabaseGetType
    {
        None,
        OpenConnection,
        ActivateDatabase,
        ActivateAndOpen
    }
}
