using Aras.Server.Core;

namespace Aras.Common
{
    /// <summary>
    /// Server-wide storage of named objects for one database, shared by the requests of every
    /// server instance that uses it.
    /// </summary>
    internal interface IStorage
    {
        /// <summary>
        /// Names the storage; one value per database.
        /// </summary>
        string StorageId { get; }

        object GetObject(string key);

        void SetObject(string key, object value);

        void RemoveObject(string key);

        BaseCallContext GetCallContext();
    }
}
