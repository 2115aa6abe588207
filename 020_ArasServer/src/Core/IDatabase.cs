namespace Aras.Server.Core
{
    /// <summary>
    /// The database of the current request.
    /// </summary>
    internal interface IDatabase
    {
        InnovatorDatabase InnDatabase { get; }

        InnovatorDatabase GetDatabase();
    }
}
