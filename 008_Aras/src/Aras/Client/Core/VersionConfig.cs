/*
 * Keeps client update information in one XML file, VersionClient.xml, inside a temp folder taken
 * from server configuration. StoreToVersionFile checks the signature on incoming update data. It
 * then loads the stored content, parses the new data under the caller's server version, merges the
 * two, stamps the time and rewrites the file. LoadFromVersionFile reads the file under a shared
 * reader lock. If the file holds malformed XML, it is reset to empty defaults, and a missing file
 * or folder yields empty content. StoreLock serializes whole store operations, while RwLock
 * separates file readers from writers.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Xml;

namespace Aras.Client.Core
{
	/// <summary>
    /// Represents a static holder of client update information.
	/// </summary>
	public sealed class VersionConfig
	{
		#region Private fileds

        /// <summary>
        /// Resolved once, when the type initializes; a temp path under the application base
        /// directory is passed as the default for the "temp_folder" parameter.
        /// </summary>
        private static readonly string TempFolder = Convert.ToString(ClientConfig.GetServerConfig().GetOperatingParameter("temp_folder",
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "temp")), CultureInfo.InvariantCulture);

        private const string FileName = "VersionClient.xml";
        
        private static readonly ReaderWriterLock RwLock = new ReaderWriterLock();
        /// <summary>
        /// Held across the whole load, merge and save. Without it, two concurrent stores could both
        /// read the same old file, and the later write would drop the other's merged data.
        /// </summary>
        private static readonly object StoreLock = new object();

		#endregion

		/// <summary>
		/// Hides accidental instantiating of static class.
		/// </summary>
		private VersionConfig()
		{
		}

        internal static StatusCode StoreToVersionFile(Aras.Common.Service.UpdateInfo updateInfo, Version serverVersion)
        {
            // Verification happens before any lock or file access, so a rejected update leaves the
            // stored file untouched.
            if (!Aras.Common.Cryptography.RSACryptoHelper.Verify(updateInfo))
            {
                return StatusCode.VerificationFails;
            }

            lock (StoreLock)
            {
            // This may call ReinitVersionFile, which takes the writer lock, but it returns with no
            // RwLock held, so the writer lock at 598 cannot conflict with it.
            var updateInfoContent = LoadFromVersionFile();
            var additional_info = new UpdateInfoContent(serverVersion);
            additional_info.Load(updateInfo);
            // Merge overwrites Css, Url and both versions, and inserts or replaces flags and
            // messages by key. For example, stored {1.0: false} merged with new data for server
            // 2.0 that has available="true" gives {1.0: false, 2.0: true}.
            updateInfoContent.Merge(additional_info);
            updateInfoContent.LatestUpdateTime = DateTime.Now.ToUniversalTime();
            XmlDocument outDom = updateInfoContent.SerializeToDom();
            // Taken only after serialization, so readers are blocked just for the file write
            // itself.
            RwLock.AcquireWriterLock(Timeout.Infinite);
            try
            {
                // FileMode.Create truncates any existing file, so the merged document fully
                // replaces it.
                using (var fileSysten = File.Open(string.Format(CultureInfo.InvariantCulture, "{0}/{1}", TempFolder, FileName),
                    FileMode.Create, FileAccess.Write))
                {
                    outDom.Save(fileSysten);
                }
                return StatusCode.Success;
            }
            catch (IOException)
            {
                // Only IOException is mapped to a status code; the finally block releases the
                // writer lock in either case.
                return StatusCode.IOFailure;
            }
            finally
            {
                RwLock.ReleaseWriterLock();
            }
            }
        }
        
        /// <summary>
        /// Loads information about client update.
        /// </summary>
        /// <returns>Object contains client update info.</returns>
        public static UpdateInfoContent LoadFromVersionFile()
        {
            var outDom = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
            var outNav = outDom.CreateNavigator();
            
            // This instance starts with the executing assembly's version as its server version.
            UpdateInfoContent result = new UpdateInfoContent();
            try
	        {
		        LoadFromVersionFile_implementation(outDom);
            }
            catch (XmlException)
            {
                // The malformed file is overwritten with default content, and the caller receives
                // an empty Update root.
                ReinitVersionFile();
                outNav.AppendChildElement(string.Empty, "Update", string.Empty, string.Empty);
            }
            catch (FileNotFoundException)
            {
                // Nothing is created on disk here; the result then holds only constructor
                // defaults.
                outNav.AppendChildElement(string.Empty, "Update", string.Empty, string.Empty);
            }
            catch (DirectoryNotFoundException)
            {
                outNav.AppendChildElement(string.Empty, "Update", string.Empty, string.Empty);
            }
            // A round-trip through the XML text, so that LoadFromXml alone does the parsing
            // whether the file was read or replaced by an empty root.
            result.LoadFromXml(outDom.OuterXml);
            return result;
        }

        /// <summary>
        /// The finally block releases the reader lock before any caller catch runs, so
        /// ReinitVersionFile can take the writer lock afterwards.
        /// </summary>
        private static void LoadFromVersionFile_implementation(XmlDocument outDom)
        {
            RwLock.AcquireReaderLock(Timeout.Infinite);
            try
            {
                using (var fileSystem = File.OpenRead(string.Format(CultureInfo.InvariantCulture, "{0}/{1}", TempFolder, FileName)))
                {
                    outDom.Load(fileSystem);
                }
            }
            finally
            {
                RwLock.ReleaseReaderLock();
            }
        }

        private static void ReinitVersionFile()
        {
            // Default content: empty URL and CSS elements, LatestUpdateTime set to
            // DateTime.MinValue, and no version, flags or messages.
            XmlDocument updateDom = new UpdateInfoContent().SerializeToDom();
            RwLock.AcquireWriterLock(Timeout.Infinite);
            try
            {
                using (var fileSystem = File.Open(string.Format(CultureInfo.InvariantCulture, "{0}/{1}", TempFolder, FileName),
                    FileMode.Create, FileAccess.Write))
                {
                    updateDom.Save(fileSystem);
                }
            }
            finally
            {
                RwLock.ReleaseWriterLock();
            }
        }
    }
}
