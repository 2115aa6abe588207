/*
 * Encrypts the listed vault files into a temp folder, uploads each result to the FTP server and
 * reports each outcome. The constructor reads the service user and the file list. UploadFiles
 * writes a settings XML and calls EncryptFiles before uploading, because BuildXmlForJava is what
 * sets each file's local FilePath. UploadFile starts each upload asynchronously,
 * EndGetStreamCallback writes the bytes and EndGetResponseCallback reports. A network failure
 * while writing goes to ResumeUpload, which polls the remote size and then appends the rest,
 * accepts a complete file or gives up after ten minutes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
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
   internal class TruUploader : TruFileTransfer
   {
      private const string ActionEncryption = "Encryption";
      private const string SenderPrivateKey = "SENDERPRIVATEKEY";
      private const string UploadTempDir = "upload.tmp";
      private const int TimeoutBetweenGetFileSizeRequests = 10 * 1000; // in milliseconds
      /// <summary>
      /// ResumeUpload keeps polling for this long before it reports the stored failure.
      /// </summary>
      private const int TimeoutForLockedFileOnFtp = 10 * 60 * 1000; // in milliseconds

      private readonly int _serviceUserId;
      private readonly string _serviceUserPublicKey;
      private readonly List<TruFileInfo> _files;


      internal TruUploader(HttpContext httpContext, XmlDocument inDom, int threads)
         : base(httpContext, inDom, threads)
      {
         XmlNode fileExchangeNode = inDom.SelectSingleNode(VaultXml.ROOT_NODE_NAME);
         XmlNode serviceUserNode = fileExchangeNode.SelectSingleNode(TelrivexVaultXml.SRV_USER_XPATH);

         // Int32.Parse throws FormatException unless the srv_user id is an integer. The id goes
         // into the first receiver's metadata.
         _serviceUserId = Int32.Parse(serviceUserNode.SelectSingleNode(TelrivexVaultXml.SRV_USER_ID_XPATH).InnerText, NumberStyles.Integer, CultureInfo.InvariantCulture);
         _serviceUserPublicKey = serviceUserNode.SelectSingleNode(TelrivexVaultXml.SRV_USER_PUBLIC_KEY_XPATH).InnerText;
         _files = new List<TruFileInfo>();
         XmlNode filesNode = fileExchangeNode.SelectSingleNode(TelrivexVaultXml.FILES_XPATH);
         if (filesNode != null)
         {
            XmlNodeList fileNodes = filesNode.SelectNodes(TelrivexVaultXml.FILE_XPATH);
            foreach (XmlNode fileNode in fileNodes)
            {
               // Unlike downloads, each file needs a file_id, which locates its source folder
               // through GetPathFromId.
               string relId = fileNode.SelectSingleNode(TelrivexVaultXml.REL_FILE_ID).InnerText;
               string fileId = fileNode.SelectSingleNode(TelrivexVaultXml.FILE_ID_XPATH).InnerText;
               string fileName = fileNode.SelectSingleNode(TelrivexVaultXml.FILE_NAME_XPATH).InnerText;
               _files.Add(new TruFileInfo(fileId, fileName, relId));
            }
         }
      }

      internal void UploadFiles()
      {
         // The settings file is named TransactionId plus .send.xml in the temp root; the finally
         // block deletes it whatever happens.
         string encryptionSettingsTempPath = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2}{3}", GetTempDirRoot(), Path.DirectorySeparatorChar, TransactionId, ".send.xml");
         try
         {
            string tempDir = GetTempDir();
            Utils.CreateDirectoryIfNotExists(tempDir);

            // BuildXmlForJava also assigns each file's FilePath, which UploadFilesImplementation
            // relies on.
            System.IO.File.WriteAllText(encryptionSettingsTempPath, BuildXmlForJava());

            EncryptFiles(encryptionSettingsTempPath);

            InitSemaphores(_files.Count);

            UploadFilesImplementation();
         }
         catch (Exception ex)
         {
            // Any failure before or while starting the uploads is reported once, with no file
            // info, instead of being thrown.
            SendResultToInnovatorServer(FileExchangeTxnType.Upload, null, ex);
         }
         finally
         {
            if (System.IO.File.Exists(encryptionSettingsTempPath))
               System.IO.File.Delete(encryptionSettingsTempPath);

            CleanupTempFiles();
         }
      }

      private void UploadFilesImplementation()
      {
         string host = TransformHostName(FtpHost);

         foreach (TruFileInfo truFileInfo in _files)
         {
            //set transaction status to 'started'
            UpdateFileExchangeTxnState(truFileInfo.RelId, ExchangeStatus.InProgress, FileExchangeTxnType.Upload);

            //upload
            FileInfo fileInfo = new FileInfo(truFileInfo.FilePath);
            // The remote name is the local temp name, such as TX1_report.pdf, passed through
            // EncodeFileName.
            string ftpFileName = host + "/" + FtpUploadDirectory + "/" + TruFileTransfer.EncodeFileName(fileInfo.Name);
            Uri ftpUri = new Uri(ftpFileName);
            MaxThreadsSemaphore.WaitOne();
            // Starts at offset 0 with a full upload. UploadFile returns at once, so uploads
            // overlap up to the MaxThreadsSemaphore limit.
            UploadFile(ftpUri, truFileInfo, WebRequestMethods.Ftp.UploadFile, 0, 1);
         }

         // Waits once per file on TotalFilesSemaphore before UploadFiles reaches its cleanup.
         for (int i = 0; i < _files.Count; i++)
            TotalFilesSemaphore.WaitOne();
      }

      /// <summary>
      /// The offset only sets the local read position. On a resume, the server side is handled by
      /// passing APPE as the method, the FTP command that appends to the remote file.
      /// </summary>
      private void UploadFile(Uri uri, TruFileInfo truFileInfo, string webRequestMethod, long offset, int attemptNumber)
      {
         FtpWebRequest ftpRequest = CreateFtpWebRequest(uri, webRequestMethod);
         FtpState state = new FtpState { Request = ftpRequest, Uri = uri, AttemptNumber = attemptNumber, ContentOffset = offset, TruFileInfo = truFileInfo };
         ftpRequest.BeginGetRequestStream(new AsyncCallback(EndGetStreamCallback), state);
      }

      /// <summary>
      /// Called after a WebException while writing. Every 10 seconds it asks for the remote size: a
      /// smaller size resumes with APPE from that size, an equal size counts as success, and -1 or
      /// a larger size keeps waiting. For example, with 1,000,000 bytes locally and 600,000
      /// remotely, the remaining 400,000 are sent from offset 600,000.
      /// </summary>
      [SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope", Justification = "The Stopwatch will not use Dispose() in this scenario.")]
      private void ResumeUpload(FtpState state)
      {
         Uri uri = state.Uri;
         FileInfo fileInfo = new FileInfo(state.TruFileInfo.FilePath);

         Stopwatch stopwatch = new Stopwatch();
         stopwatch.Start();

         do
         {
            // The pause comes before the check, so even the first size request happens 10 seconds
            // after the failure.
            Thread.Sleep(TimeoutBetweenGetFileSizeRequests);

            long sizeOnFtp = GetFileSizeIfExistsOnFtp(uri);
            if ((sizeOnFtp != -1) && (sizeOnFtp < fileInfo.Length))
            {
               // The resumed upload runs as a new asynchronous request that reports on its own, so
               // this method returns without reporting.
               UploadFile(state.Uri, state.TruFileInfo, "APPE", sizeOnFtp, ++state.AttemptNumber);
               return;
            }
            if (sizeOnFtp == fileInfo.Length)
            {
               // The remote copy is complete, so the earlier write error is dropped and success is
               // reported.
               state.OperationException = null;
               break;
            }
         } while (stopwatch.ElapsedMilliseconds < TimeoutForLockedFileOnFtp);

         // Reached on success, or once the ten minutes run out, in which case the stored exception
         // is reported.
         ReportUploadAndComplete(state);
      }

      /// <summary>
      /// Reports the upload's outcome and releases its transfer slot, also when the report fails.
      /// </summary>
      private void ReportUploadAndComplete(FtpState state)
      {
         try
         {
            SendResultToInnovatorServer(FileExchangeTxnType.Upload, state.TruFileInfo, state.OperationException);
         }
         finally
         {
            OnFileTransferCompletedHandler();
         }
      }

      /// <summary>
      /// Streams the local file from ContentOffset into the request, then waits asynchronously for
      /// the server's reply. An offset at or past the file length sends nothing.
      /// </summary>
      private void EndGetStreamCallback(IAsyncResult asyncResult)
      {
         FtpState state = (FtpState)asyncResult.AsyncState;
         try
         {
            using (Stream requestStream = state.Request.EndGetRequestStream(asyncResult))
            {
               byte[] buffer = new byte[BufferSize];
               using (FileStream stream = System.IO.File.OpenRead(state.TruFileInfo.FilePath))
               {
                  if (state.ContentOffset < stream.Length)
                  {
                     stream.Seek(state.ContentOffset, SeekOrigin.Begin);
                     int bytesRead;
                     do
                     {
                        bytesRead = stream.Read(buffer, 0, BufferSize);
                        requestStream.Write(buffer, 0, bytesRead);
                        state.AttemptNumber = 1;
                     } while (bytesRead != 0);
                  }
               }
            } //requestStream

            // On this path the response callback, not this one, reports the result and releases
            // the transfer.
            state.Request.BeginGetResponse(EndGetResponseCallback, state);
         }
         catch (WebException ex)
         {
            state.OperationException = ex;
            state.OperationComplete.Set();
            // The resume logic runs on this callback thread and may hold it for up to ten minutes.
            ResumeUpload(state);
         }
         catch (IOException ex)
         {
            state.OperationException = ex;
            state.OperationComplete.Set();
            // A local read error cannot be resumed, so it is reported at once.
            ReportUploadAndComplete(state);
         }
      }

      /// <summary>
      /// Completes the request and reports it. The finally block releases the transfer in every
      /// case, even when reporting throws.
      /// </summary>
      private void EndGetResponseCallback(IAsyncResult ar)
      {
         FtpState state = (FtpState)ar.AsyncState;
         try
         {
            using (FtpWebResponse response = (FtpWebResponse)state.Request.EndGetResponse(ar))
            {
               state.StatusDescription = response.StatusDescription;
            }
            state.OperationComplete.Set();

            // Each request gets a fresh state, so OperationException is still null here and this
            // reports success.
            SendResultToInnovatorServer(FileExchangeTxnType.Upload, state.TruFileInfo, state.OperationException);
         }
         catch (WebException ex)
         {
            state.OperationException = ex;
            state.OperationComplete.Set();
            SendResultToInnovatorServer(FileExchangeTxnType.Upload, state.TruFileInfo, state.OperationException);
         }
         finally
         {
            OnFileTransferCompletedHandler();
         }
      }

      /// <summary>
      /// Builds the encryption settings: a ROOT element with the action, the sender, the community
      /// private key and the transaction id, two Receiver elements, and a Filelist with one File
      /// per upload.
      /// </summary>
      private string BuildXmlForJava()
      {
         XmlDocument dom = WindowsAuthenticationHelper.CreateXmlDocument();
         dom.LoadXml("<ROOT />");

         Dictionary<string, string> nodesAndValues = new Dictionary<string, string>
                                                      {
                                                         {Action, ActionEncryption},
                                                         {Receiver, String.Empty},
                                                         {Sender, "TRUARAS".ToLowerInvariant()},
                                                         {SenderPrivateKey, CommunityPrivateKey},
                                                         {Transid, TransactionId},
                                                         {Filelist, String.Empty}
                                                      };
         AddNodeToXmlDocument(dom, dom.DocumentElement, nodesAndValues);

         // This call adds a second Receiver so that SelectNodes returns two. Index 0 gets the
         // service user's id and public key, and index 1 the community public key.
         nodesAndValues = new Dictionary<string, string> { { Receiver, String.Empty } };
         AddNodeToXmlDocument(dom, dom.DocumentElement, nodesAndValues);

         XmlNodeList productNodes = dom.DocumentElement.SelectNodes(Receiver);
         for (int i = 0; i < productNodes.Count; i++)
         {
            XmlNode productNode = productNodes[i];
            var metadataNode = dom.CreateElement(Metadata);
            productNode.AppendChild(metadataNode);
            productNode = metadataNode;

            string publicKey = i == 0 ? _serviceUserPublicKey : CommunityPublicKey;
            string userId = i == 0 ? _serviceUserId.ToString(CultureInfo.InvariantCulture) : "TRUARAS".ToLowerInvariant();

            nodesAndValues = new Dictionary<string, string>
                                {
                                   {ReceiverUserid, userId},
                                   {PublicKey, publicKey}
                                };
            AddNodeToXmlDocument(dom, productNode, nodesAndValues);
         }

         foreach (var truFileInfo in _files)
         {
            // The source is the vault file's folder, found from its file_id, plus the file name; a
            // name that resolves outside that folder throws.
            string sourceDir = GetPathFromId(truFileInfo.FileId);
            string tempFile = Path.Combine(sourceDir, truFileInfo.FileName);
            EnsurePathInsideDirectory(tempFile, sourceDir);
            // The encrypted copy goes to upload.tmp as TransactionId, an underscore and the name.
            // This is the same path the upload later reads.
            truFileInfo.FilePath = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2}_{3}", GetTempDir(), Path.DirectorySeparatorChar, TransactionId, truFileInfo.FileName);
            EnsurePathInsideDirectory(truFileInfo.FilePath, GetTempDir());

            XmlNode fileNode = dom.DocumentElement.SelectSingleNode(Filelist);
            var fileElement = dom.CreateElement(File);
            fileNode.AppendChild(fileElement);
            nodesAndValues = new Dictionary<string, string>
                                                   {
                                                      {InputFile, tempFile},
                                                      {OutputFile, truFileInfo.FilePath}
                                                   };

            AddNodeToXmlDocument(dom, fileElement, nodesAndValues);
         }

         return dom.OuterXml;
      }

      protected override string GetTempDir()
      {
         return Path.Combine(GetTempDirRoot(), UploadTempDir);
      }

      /// <summary>
      /// Resolves both paths, gives the base exactly one trailing separator and compares prefixes
      /// ignoring case. With base C:\vault\A, the path C:\vault\AB\x fails because the base becomes
      /// C:\vault\A\ first.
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
      /// Asks the server for the file size synchronously and returns -1 on any WebException, such
      /// as a missing file or an unsupported SIZE command. ResumeUpload treats -1 as a reason to
      /// keep waiting.
      /// </summary>
      [SuppressMessage("Microsoft.Performance", "CA1303:DoNotPassLiteralsAsLocalizedParameters", MessageId = "System.Console.WriteLine(System.String)", Justification = "This is the last method in the chain which fails if file SIZE-command is not supported.")]
      private long GetFileSizeIfExistsOnFtp(Uri uri)
      {
         long fileSize = -1L;
         try
         {
            FtpWebRequest ftpRequest = CreateFtpWebRequest(uri, WebRequestMethods.Ftp.GetFileSize);
            using (FtpWebResponse response = (FtpWebResponse)ftpRequest.GetResponse())
            {
               fileSize = response.ContentLength;
               Console.WriteLine(fileSize);
            }
         }
         catch (WebException) { }

         return fileSize;
      }
   }
}
