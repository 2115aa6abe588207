namespace Aras.Common
{
    /// <summary>
    /// Shares one value per AtomicAction between server instances. Acquire reads it, Release writes
    /// what the caller computed; GetLockObject serialises the callers inside this process.
    /// </summary>
    internal interface IDistributedSynchronizer
    {
        object Acquire(AtomicAction action, IStorage context);

        void Release(AtomicAction action, IStorage context, object value);

        object GetLockObject(AtomicAction action);

        object ResetCache(string key, IStorage context);
    }
}
