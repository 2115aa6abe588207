/*
 * Element names read from the exchange request XML: FTP settings, community keys, the service user
 * and the file list. The uploader selects srv_user, then its id and public_key. Both transfers
 * select files, then each file with its rel_file_id and file_name, and the uploader also reads
 * file_id.
 */
namespace Aras.Server.FileExchange.DorteRo
{
   internal static class TelrivexVaultXml
   {
      internal const string TXN_ID_XPATH = "txn_id";

      internal const string FTP_USER_NAME_XPATH = "user_name";
      internal const string FTP_USER_PWD_XPATH = "user_pwd";
      internal const string FTP_HOST_XPATH = "host";
      internal const string FTP_UPLOAD_DIR = "upload_dir";
      internal const string FTP_DOWNLOAD_DIR = "download_dir";
      internal const string FREE_COMMUNITY_PUBLIC_KEY = "free_comunity_public_key";
      internal const string FREE_COMMUNITY_PRIVATE_KEY = "free_comunity_private_key";

      internal const string SRV_USER_XPATH = "srv_user";
      /// <summary>
      /// The uploader parses this value as an integer with the invariant culture.
      /// </summary>
      internal const string SRV_USER_ID_XPATH = "id";
      internal const string SRV_USER_PUBLIC_KEY_XPATH = "public_key";
      internal const string USER_NAME_XPATH = "user_name";

      internal const string FILES_XPATH = "files";
      internal const string FILE_XPATH = "file";
      internal const string FILE_NAME_XPATH = "file_name";
      internal const string FILE_ID_XPATH = "file_id";
      internal const string REL_FILE_ID = "rel_file_id";
   }
}
