/*
 * Transfer direction; the service matches the request's action against Upload and Download.
 */
namespace Aras.Server.FileExchange.DorteRo
{
   internal enum FileExchangeTxnType 
   {
      None,
      Upload,
      Download
   }
}
