/*
 * Names of the FileExchange root element and the action, service and transaction id attributes
 * that TruExchangeService requires.
 */
namespace Aras.Server.FileExchange.DorteRo
{
   internal static class VaultXml
   {
      internal const string ROOT_NODE_NAME = "FileExchange";
      internal const string ACTION_ATTR_NAME = "action";
      internal const string SERVICE_ATTR_NAME = "service";
      internal const string TXN_ID_ATTR_NAME = "fex_txn_id";
      internal const string REL_FILE_ID = "rel_file_id";
   }
}
