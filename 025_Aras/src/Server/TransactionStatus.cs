namespace Aras.Server
{
    /// <summary>
    /// What a recipient reports back about a transaction; the name, in upper case, goes on the wire.
    /// </summary>
    internal enum TransactionStatus
    {
        Delivered,
        Received
    }
}
