using Aras.IOM;

namespace Aras.FileExchange
{
    /// <summary>
    /// A file exchange provider: it prepares the upload or download package of a file exchange
    /// transaction, starts the transfer and is told when all files are through.
    /// </summary>
    public interface IFileExchangeService
    {
        Item SetupFileExchangeUpload(Item fileExchangePackage, object data);

        Item SetupFileExchangeDownload(object data);

        void StartFileExchangeTxn(Item fileExchangeTransaction);

        void AfterTransferAllNotification(Item fileExchangeTransaction);
    }
}
