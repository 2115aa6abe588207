using System.Collections;

namespace Aras.Server.Core
{
    /// <summary>
    /// The application-wide state shared by all sessions.
    /// </summary>
    internal interface IInnovatorApplication : IEnumerable
    {
        object this[string key] { get; set; }

        void Lock();

        void Unlock();

        void Remove(string name);
    }
}
