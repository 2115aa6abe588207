namespace Aras.Common
{
    /// <summary>
    /// The shared values a DistributedSynchronizer coordinates; each name is also the name of the
    /// variable that holds the value.
    /// </summary>
    internal enum AtomicAction
    {
        CreatePrivateKey,
        CountLicenses
    }
}
