/*
 * Holds the SOAP action name for processing a file transfer result.
 */
namespace Aras.Server.FileExchange.DorteRo
{
   internal static class SOAPAction
   {
      internal const string ProcessFileTransferResult = "ProcessFileTransferResult";
   }
}
