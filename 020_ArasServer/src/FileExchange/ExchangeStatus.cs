/*
 * File exchange enums: the provider, the exchange status, upload or download, and the SOAP
 * actions. All of them use default numbering from 0.
 */
namespace Aras.Server.FileExchange
{
    /// <summary>
    /// SameService is the only member, so its value is 0.
    /// </summary>
    public enum FileExchangeServiceProvider
    {
        SameService
    }

    /// <summary>
    /// The five statuses run from NotStarted (0) to Failed (4).
    /// </summary>
    internal enum ExchangeStatus
    {
        NotStarted,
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
    /// <summary>
    /// Possible actions on data for SOAP-enabled file exchange.
    /// </summary>
    internal enum SOAPAction
    {
        ProcessFileTransferResult,
        CreateFileExchangeTxn,
        StartFileExchangeTxn
    }
}
