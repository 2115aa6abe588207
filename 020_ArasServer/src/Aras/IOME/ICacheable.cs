namespace Aras.IOME
{
    /// <summary>
    /// A metadata object kept in the server cache. The cache drops it when any item whose id it
    /// returns changes.
    /// </summary>
    internal interface ICacheable
    {
        string[] GetGuidsItemDependsOn();
    }
}
