/*
 * Status values for a file exchange; the transfers mark each file InProgress.
 */
namespace Aras.Server.FileExchange.DorteRo
{
   internal enum ExchangeStatus 
   {
      None,
      NotStarted,
      InProgress,
      Success,
      ErrorOccurred,
      Failed
   }
}
