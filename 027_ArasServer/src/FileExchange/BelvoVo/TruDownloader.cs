/*
 * Downloads each listed file from the FTP server into a per-transaction temp folder, then passes
 * it to EncryptFiles with settings whose action is Decryption, so it lands under a new id. The
 * constructor reads the file list. DownloadFiles creates the temp folder, sizes the semaphores and
 * runs the loop, and its finally block deletes the settings XML and temp files even when an
 * exception escapes. DownloadFile starts an asynchronous FTP request, and its callback writes to
 * disk while DownloadFile waits on the state's event, so files are fetched one after another.
 * Failed attempts resume from the current local length, and each final outcome goes to
 * SendResultToInnovatorServer.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Threading;
using System.Web;
using System.Xml;

using Aras.Net;
using Aras.Server.FileExchange.DorteRo;

namespace Aras.Server.FileExchange.BelvoVo
{
   internal class TruDownloader : TruFileTransfer
   {
      private const string ActionDecryption = "Decryption";
      private const string SenderPublicKey = "SENDERPUBLICKEY";
      private const string DownloadTempDir = "download.tmp";

      private readonly List<TruFileInfo> _files;


      internal TruDownloader(HttpContext httpContext, XmlDocument inDom, int threads)
         : base(httpContext, inDom, threads)
      {
         // Selecting without a leading // from the document matches only the root element itself,
         // so the root must be named FileExchange; otherwise fileExchangeNode is null and the next
         // lookup throws.
         XmlNode fileExchangeNode = inDom.SelectSingleNode(VaultXml.ROOT_NODE_NAME);
         _files = new List<TruFileInfo>();
         XmlNode filesNode = fileExchangeNode.SelectSingleNode(TelrivexVaultXml.FILES_XPATH);
         // Without a files element the list stays empty and DownloadFiles transfers nothing.
         if (filesNode != null)
         {
            XmlNodeList fileNodes = filesNode.SelectNodes(TelrivexVaultXml.FILE_XPATH);
            foreach (XmlNode fileNode in fileNodes)
            {
               // Both rel_file_id and file_name must be present, since a missing one makes
               // InnerText throw. The file id stays null because the decrypted copy gets a fresh
               // id later.
               string relId = fileNode.SelectSingleNode(TelrivexVaultXml.REL_FILE_ID).InnerText;
               string fileName = fileNode.SelectSingleNode(TelrivexVaultXml.FILE_NAME_XPATH).InnerText;
               _files.Add(new TruFileInfo(null, fileName, relId));
            }
         }
      }

      internal void DownloadFiles()
      {
         try
         {
            string tempDir = GetTempDir();
            Utils.CreateDirectoryIfNotExists(tempDir);

            // The semaphores are sized by file count; the end of DownloadFilesImplementation waits
            // on TotalFilesSemaphore once per file.
            InitSemaphores(_files.Count);

            DownloadFilesImplementation();
         }
         finally
         {
            CleanupTempConfigFiles();
            CleanupTempFiles();
         }
      }

      private void DownloadFilesImplementation()
      {
         string host = TransformHostName(FtpHost);

         foreach (TruFileInfo truFileInfo in _files)
         {
            //set transaction status to 'started'
            UpdateFileExchangeTxnState(truFileInfo.RelId, ExchangeStatus.InProgress, FileExchangeTxnType.Download);

            //download
            string ftpFileName = string.Format(CultureInfo.InvariantCulture, "{0}/{1}/{2}_{3}", host, FtpDownloadDirectory, TransactionId, TruFileTransfer.EncodeFileName(truFileInfo.FileName));
            // The remote name is the download directory, then TransactionId, an underscore and the
            // name passed through EncodeFileName. For transaction TX1 and report.pdf this is
            // host/dir/TX1_ followed by the encoded report.pdf.
            Uri ftpUri = new Uri(ftpFileName);
            // The local copy keeps the raw file name with the same TransactionId prefix, which
            // DownloadFileCompletedHandler strips off again.
            string outFilePath = string.Format(CultureInfo.InvariantCulture, "{0}{1}{2}_{3}", GetTempDir(), Path.DirectorySeparatorChar, TransactionId, truFileInfo.FileName);
            // Rejects a name whose .. segments or rooted form would resolve outside the temp
            // folder, before anything is written.
            EnsurePathInsideDirectory(outFilePath, GetTempDir());
            truFileInfo.FilePath = outFilePath;
            MaxThreadsSemaphore.WaitOne();
            // DownloadFile blocks until this file, including all its retries, has finished, so the
            // loop handles files one at a time.
            DownloadFile(truFileInfo, ftpUri, 1);
         }

         // Waits once per file on TotalFilesSemaphore before DownloadFiles moves on to its
         // cleanup.
         for (int i = 0; i < _files.Count; i++)
            TotalFilesSemaphore.WaitOne();
      }

      /// <summary>
      /// Starts one attempt and blocks until the callback signals OperationComplete. It then hands
      /// the state to DownloadFileCompletedHandler, which may call back here for the next attempt.
      /// </summary>
      private void DownloadFile(TruFileInfo truFileInfo, Uri uri, int attemptNumber)
      {
         string fileName = truFileInfo.FilePath;
         FtpWebRequest ftpRequest = CreateFtpWebRequest(uri, WebRequestMethods.Ftp.DownloadFile);

         // A partial file from an earlier attempt is resumed. With 4096 bytes on disk, the request
         // asks the server to start at offset 4096 and the callback appends.
         if (System.IO.File.Exists(fileName))
         {
            FileInfo fileInfo = new FileInfo(fileName);
            //set resume position offset
            ftpRequest.ContentOffset = fileInfo.Length;
         }

         // Each attempt gets a fresh state carrying its attempt number, so the handler can decide
         // whether to retry.
         FtpState state = new FtpState {Request = ftpRequest, Uri = uri, AttemptNumber = attemptNumber, TruFileInfo = truFileInfo};
         ManualResetEvent resetEvent = state.OperationComplete;
         ftpRequest.BeginGetResponse(BeginGetResponseCallback, state);
         // Blocking here keeps the callback's file writes ahead of the handler's retry or
         // decryption.
         resetEvent.WaitOne();
         DownloadFileCompletedHandler(state);
      }

      /// <summary>
      /// Copies the response body to disk, appending when a partial file exists so that a resumed
      /// transfer continues it. Errors are recorded on the state rather than thrown.
      /// </summary>
      private static void BeginGetResponseCallback(IAsyncResult ar)
      {
         FtpState state = (FtpState) ar.AsyncState;
         try
         {
            FtpWebResponse response = (FtpWebResponse) state.Request.EndGetResponse(ar);

            using (Stream responseStream = response.GetResponseStream())
            {
               byte[] buffer = new byte[BufferSize];
               // Create versus Append must agree with the ContentOffset chosen in DownloadFile;
               // otherwise a resumed stream would overwrite the start of the file.
               FileMode fileMode = FileMode.Create;
               FileInfo fileInfo = new FileInfo(state.TruFileInfo.FilePath);
               if (fileInfo.Exists)
                  fileMode = FileMode.Append;


               using (var fileStream = new FileStream(state.TruFileInfo.FilePath, fileMode, FileAccess.Write))
               {
                  int bytesRead;
                  do
                  {
                     bytesRead = responseStream.Read(buffer, 0, BufferSize);
                     fileStream.Write(buffer, 0, bytesRead);
                     // Progress resets the attempt counter, so the retries start over after each
                     // failure that follows progress.
                     state.AttemptNumber = 1;
                  } while (bytesRead != 0);
               } //fileStream
            } //responseStream

            state.OperationException = null;
            // The event is set on the success path and in both catch branches, so any exception
            // thrown here still releases the waiting DownloadFile.
            state.OperationComplete.Set();
            response.Close();
         }
         catch (WebException ex)
         {
            state.OperationException = ex;
            state.OperationComplete.Set();
         }
         catch (Exception ex)
         {
            state.OperationException = ex;
            state.OperationComplete.Set();
         }
      }

      private void DownloadFileCompletedHandler(FtpState ftpState)
      {
         // The FileInfo is built from the path alone, so its Name is available even when nothing
         // was written.
         FileInfo fileInfo = new FileInfo(ftpState.TruFileInfo.FilePath);
         Exception exception = ftpState.OperationException;
         // With a NumberOfResumeAttempts of 3, failing attempts 1 and 2 are retried after the
         // pause, and a failure on attempt 3 is reported.
         if ((exception != null) && (ftpState.AttemptNumber < NumberOfResumeAttempts))
         {
            Thread.Sleep(TimeoutBetweenResumeAttempts);
            DownloadFile(ftpState.TruFileInfo, ftpState.Uri, ++ftpState.AttemptNumber);
            return;
         }

         // The decrypted file gets a new 32-character upper-case hex id, which picks its vault
         // folder through GetPathFromId.
         string newId = Guid.NewGuid().ToString("N").ToUpper(CultureInfo.InvariantCulture);
         // Strips the TransactionId and underscore prefix. With TransactionId TX1 and local name
         // TX1_report.pdf, this gives report.pdf.
         string decryptedFileName = fileInfo.Name.Substring(this.TransactionId.Length + 1);
         if (exception == null) // no problem ocurred during downloading 
            exception = DecryptDownloadedFile(fileInfo, newId, decryptedFileName);

         // The result is sent in both cases; exception is null only when the download and the
         // decryption both succeeded.
         SendResultToInnovatorServer(FileExchangeTxnType.Download, new TruFileInfo(newId, decryptedFileName), exception);

         OnFileTransferCompletedHandler();
      }

      /// <summary>
      /// Returns the failure instead of throwing, so the handler can still report it. Any exception
      /// is wrapped with the file name and the transaction id.
      /// </summary>
      private Exception DecryptDownloadedFile(FileSystemInfo fileInfo, string newId, string fileName)
      {
         Exception result = null;
         try
         {
            string filePath = GetPathFromId(newId);
            Utils.CreateDirectoryIfNotExists(filePath);

            // The settings file sits in the temp root, not in download.tmp, and its name ends in
            // _receive.xml so that CleanupTempConfigFiles can find it by pattern.
            string encryptionSettingsTempPath = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2}_{3}_receive.xml",
               GetTempDirRoot(), Path.DirectorySeparatorChar, TransactionId, fileName);
            string encrytionSettings = BuildXmlForJava(filePath, fileInfo);
            System.IO.File.WriteAllText(encryptionSettingsTempPath, encrytionSettings);

            // The settings written above carry the Decryption action, which sets this call apart
            // from the upload's use of EncryptFiles.
            EncryptFiles(encryptionSettingsTempPath);
         }
         catch (Exception ex)
         {
            string exceptionMessage = String.Format(CultureInfo.InvariantCulture,
                                                "Error during downloading or decrypting file '{0}' (Telrivex transaction - '{1}'): {2}",
                                                fileInfo.Name, TransactionId, ex.Message);
            result = new TruFileTransferException(exceptionMessage, ex);
         }

         return result;
      }

      /// <summary>
      /// Builds a ROOT element holding the action, the sender, the sender public key and the
      /// transaction id. It adds a Receiver with Metadata holding the receiver user id and private
      /// key, and a Filelist with one File that maps the downloaded file to the target folder.
      /// </summary>
      private string BuildXmlForJava(string targerDir, FileSystemInfo sourceFileInfo)
      {
         XmlDocument dom = WindowsAuthenticationHelper.CreateXmlDocument();
         dom.LoadXml("<ROOT />");

         // Receiver and Filelist are added empty so that the lookups below can find them and add
         // children.
         Dictionary<string, string> nodesAndValues = new Dictionary<string, string>
                                                      {
                                                         {Action, ActionDecryption},
                                                         {Receiver, String.Empty},
                                                         {Sender, "TRUARAS".ToLowerInvariant()},
                                                         {SenderPublicKey, CommunityPublicKey},
                                                         {TruFileTransfer.Transid, TransactionId},
                                                         {TruFileTransfer.Filelist, String.Empty}
                                                      };
         AddNodeToXmlDocument(dom, dom.DocumentElement, nodesAndValues);

         nodesAndValues = new Dictionary<string, string>
                                                      {
                                                         {ReceiverUserid, "TRUARAS".ToLowerInvariant()},
                                                         {PrivateKey, CommunityPrivateKey}
                                                      };
         XmlNode productNode = dom.DocumentElement.SelectSingleNode(TruFileTransfer.Receiver);
         var metadataNode = dom.CreateElement(TruFileTransfer.Metadata);
         productNode.AppendChild(metadataNode);
         productNode = metadataNode;
         AddNodeToXmlDocument(dom, productNode, nodesAndValues);

         // Uses the same prefix stripping as DownloadFileCompletedHandler, so the output name
         // matches the name reported there.
         string fileName = sourceFileInfo.Name.Substring(this.TransactionId.Length + 1);

         XmlNode fileNode = dom.DocumentElement.SelectSingleNode(Filelist);
         var fileElement = dom.CreateElement(TruFileTransfer.File);
         fileNode.AppendChild(fileElement);
         nodesAndValues = new Dictionary<string, string>
                                                      {
                                                         {InputFile, sourceFileInfo.FullName},
                                                         {OutputFile, Path.Combine(targerDir, fileName)}
                                                      };

         AddNodeToXmlDocument(dom, fileElement, nodesAndValues);

         return dom.OuterXml;
      }

      /// <summary>
      /// Downloads use a download.tmp subfolder of the temp root.
      /// </summary>
      protected override string GetTempDir()
      {
         return Path.Combine(GetTempDirRoot(), DownloadTempDir);
      }

      /// <summary>
      /// Throws unless path resolves inside baseDir. The base is normalised to exactly one trailing
      /// separator, so a sibling such as download.tmp2 fails the prefix test. The comparison
      /// ignores case, and an empty baseDir stands for the current directory.
      /// </summary>
      private static void EnsurePathInsideDirectory(string path, string baseDir)
      {
         string fullBase = Path.GetFullPath(String.IsNullOrEmpty(baseDir) ? "." : baseDir)
                              .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
         string fullPath = Path.GetFullPath(path);
         if (!fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase))
            throw new TruFileTransferException(String.Format(CultureInfo.InvariantCulture,
               "The path '{0}' is outside of the folder '{1}'", path, baseDir));
      }

      /// <summary>
      /// Deletes every _receive.xml settings file of this transaction in the temp root. It runs
      /// from the finally block in DownloadFiles, so files left behind by failed decryptions are
      /// removed too.
      /// </summary>
      private void CleanupTempConfigFiles()
      {
         string tempDirRoot = GetTempDirRoot();
         string[] tempFilePaths = Directory.GetFiles(tempDirRoot,
                                                     String.Format(CultureInfo.InvariantCulture, "{0}_*_receive.xml", TransactionId));
         foreach (string tempFilePath in tempFilePaths)
            System.IO.File.Delete(tempFilePath);
      }
   }
}
