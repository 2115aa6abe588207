/*
 * Moves files between the Aras vault and a local temp folder. DownloadFiles fetches File items by
 * id in one AML query, including their Located vault relationships. It saves each file to disk and
 * returns local paths keyed by file id. UploadFiles adds each local file as a new File item and
 * maps it to the new id. Both throw ItemErrorException when the server returns an error.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Aras.ConversionFramework.Exceptions;
using Aras.IOM;

namespace Aras.ConversionFramework.Utilities
{
    public class VaultManager : IDisposable
    {
        private readonly Innovator _innovator;
        private readonly IServerConnection _serverConnection;
        private readonly string _tempFolder;

        public VaultManager(IServerConnection serverConnection, string tempFolder)
        {
            _serverConnection = serverConnection;
            // Queries run through an Innovator built over the same connection that performs the
            // downloads.
            _innovator = IomFactory.CreateInnovator(_serverConnection);
            _tempFolder = tempFolder;
        }

        public IDictionary<string, FileInfo> DownloadFiles(IList<string> fileIds)
        {
            var query = _innovator.newItem();
            query.loadAML(
                "<Item type='File' action='get' select='id,filename'>" +
                "<Relationships>" + //Единственный повод использовать ручные файлы - вглянуть на их связи. Локации файлов - наиболее важное.
                "<Item type='Located' select='id,related_id,file_version' action='get'>" +
                "<related_id>" +
                "<Item type='Vault' select='id,vault_url' action='get'>" +
                "</Item>" +
                "</related_id>" +
                "</Item>" +
                "</Relationships>" +
                "</Item>");
            // Duplicates are dropped so each id appears once; for example, ids a, b, a become
            // "a,b".
            var idlist = String.Join(",", fileIds.Distinct().ToArray());
            query.setAttribute("idlist", idlist);

            var result = query.apply();

            if (result.isError())
                throw new ItemErrorException(result);

            var files = new Dictionary<string, FileInfo>();
            for (int i = 0; i < result.getItemCount(); i++)
            {
                var file = result.getItemByIndex(i);
                file.setAttribute("__aras_file_has_all_located__", "1");
                // GetPathInFolder rejects names such as "..\x" that would resolve outside the temp
                // folder.
                var newFileName = GetPathInFolder(_tempFolder, file.getProperty("filename"));
                // A file whose name an earlier file of this call already took goes into a folder
                // named by its id, so two files with the same filename stay separate on disk.
                if (files.Values.Any(f => String.Equals(f.FullName, newFileName, StringComparison.OrdinalIgnoreCase)))
                {
                    // Example: two files named a.pdf go to temp\a.pdf and temp\<id>\a.pdf; the
                    // check ignores case, so A.pdf would collide too.
                    var fileFolder = GetPathInFolder(_tempFolder, file.getID());
                    Directory.CreateDirectory(fileFolder);
                    newFileName = GetPathInFolder(fileFolder, file.getProperty("filename"));
                }
                var fileInfo = new FileInfo(newFileName);
                // The final argument allows overwriting a file of that name already in the folder.
                _serverConnection.DownloadFile(file, fileInfo.FullName, true);
                // Keyed by file id, so callers can find the local copy of each id they asked for.
                files.Add(file.getID(), fileInfo);
            }
            return files;
        }

        /// <summary>
        /// Resolves fileName against folder, or the current directory when folder is null or empty,
        /// and throws InvalidDataException unless the result lies inside it. The trailing separator
        /// in the prefix stops a sibling such as temp2 from passing as inside temp.
        /// </summary>
        private static string GetPathInFolder(string folder, string fileName)
        {
            var baseFolder = Path.GetFullPath(String.IsNullOrEmpty(folder) ? "." : folder);
            var fullPath = Path.GetFullPath(Path.Combine(baseFolder, fileName));
            var prefix = baseFolder.EndsWith(Path.DirectorySeparatorChar.ToString())
                ? baseFolder
                : baseFolder + Path.DirectorySeparatorChar;
            if (!fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                throw new InvalidDataException("File name '" + fileName + "' points outside of the folder '" + baseFolder + "'.");
            return fullPath;
        }

        /// <summary>
        /// Each file is applied on its own, so an error stops the loop after earlier files were
        /// already added, and no map is returned.
        /// </summary>
        public IDictionary<FileInfo, string> UploadFiles(IList<FileInfo> listOfFileForUpload)
        {
            if (listOfFileForUpload == null)
                throw new ArgumentNullException("listOfFileForUpload");

            var resultFileIDTracer = new Dictionary<FileInfo, string>();
            foreach (var file in listOfFileForUpload)
            {
                var fileItem = _innovator.newItem("File", "add");
                // The item takes only the file's name; the full local path goes to
                // attachPhysicalFile for the upload.
                fileItem.setProperty("filename", file.Name);
                fileItem.attachPhysicalFile(file.FullName);
                var result = fileItem.apply();
                if (result.isError())
                    throw new ItemErrorException(result);

                // Because this is an indexer assignment, a FileInfo listed twice is uploaded twice
                // and keeps the later id.
                resultFileIDTracer[file] = result.getID();
            }

            return resultFileIDTracer;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Holds nothing to release; subclasses may override.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {

        }
    }
}
