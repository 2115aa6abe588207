/*
 * Enums for file exchange: transaction status, direction, SOAP actions and service provider.
 */
namespace Aras.Server.FileExchange
{
    /// <summary>
    /// NotStarted is 0 and the rest follow as 1 to 4, so a default status is NotStarted.
    /// </summary>
    internal enum ExchangeStatus
    {
        NotStarted = 0,
        InProgress,
        Success,
        ErrorOccurred,
        Failed
    }

    internal enum FileExchangeTxnType
    {
        Upload,
        Download
    }

    internal enum SOAPAction
    {
        ProcessFileTransferResult = 0,
        CreateFileExchangeTxn,
        StartFileExchangeTxn,
    }

    public enum FileExchangeServiceProvider
    {
        SameService
    }
}
