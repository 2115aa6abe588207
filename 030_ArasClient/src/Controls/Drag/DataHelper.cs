/*
 * Builds the shell's file group descriptor for a drag of virtual files. Each DragFileInfo in a
 * ShellDataObject's FileInfoList becomes one FILEDESCRIPTOR, marshalled to bytes after a 4-byte
 * count. FillDataObject stores the result under FileGroupDescriptorW, together with null entries
 * for file contents and the performed drop effect, and InShellDragLoop set to 1.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text;


namespace Aras.Client.Controls.Drag
{
    /// <summary>
    /// Describes one dragged file; its write time comes from the clock when the struct is built,
    /// not from any file.
    /// </summary>
    internal struct DragFileInfo
    {
        #region Fields
        string fileName;
        string fileID;
        DateTime writeTime;
        long fileSize;
        #endregion Fields

        #region Properties
        public string FileName
        {
            get { return fileName; }
        }
        public string FileID
        {
            get { return fileID; }
        }
        public DateTime WriteTime
        {
            get { return writeTime; }
        }
        public long FileSize
        {
            get { return fileSize; }
        }
        #endregion Properties

        #region Ctor
        public DragFileInfo(string fileName, string file_ID, long fileSize)
        {
            this.fileName = fileName;
            this.fileID = file_ID;
            this.fileSize = fileSize;

            this.writeTime = DateTime.Now;
        }
        #endregion Ctor
    }

    internal class DataHelper
    {
        #region Constants
        internal const string CFSTR_PREFERREDDROPEFFECT = "Preferred DropEffect";
        internal const string CFSTR_PERFORMEDDROPEFFECT = "Performed DropEffect";

        internal const string CFSTR_FILEDESCRIPTORW = "FileGroupDescriptorW";
        internal const string CFSTR_FILECONTENTS = "FileContents";

        /// <summary>
        /// Flags that tell the receiver which FILEDESCRIPTOR fields are filled in; all four are
        /// ORed into dwFlags for every file.
        /// </summary>
        internal const int FD_WRITESTIME = 32;
        internal const int FD_FILESIZE = 64;
        internal const int FD_PROGRESSUI = 16384;
        internal const uint FD_UNICODE = 2147483648;
        #endregion Constants

        #region Ctor
        public DataHelper()
        {
        }
        #endregion Ctor

        #region Internal helpers
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        internal void FillDataObject(ShellDataObject dataObject)
        {
            MemoryStream fileDescriptor = GetFileDescriptorStream(dataObject);
            dataObject.SetData(CFSTR_FILEDESCRIPTORW, fileDescriptor);

            dataObject.SetData(CFSTR_FILECONTENTS, null);
            dataObject.SetData(CFSTR_PERFORMEDDROPEFFECT, null);
            dataObject.SetData("InShellDragLoop", 1);
        }

        internal static MemoryStream GetFileDescriptorStream(ShellDataObject dataObject)
        {
            MemoryStream memory = new MemoryStream();
            // The descriptor begins with the item count as 4 bytes in machine byte order, followed
            // by the structs back to back.
            memory.Write(BitConverter.GetBytes(dataObject.FileInfoList.Count), 0, 4);
            for (int index = 0; index < dataObject.FileInfoList.Count; index++)
            {
                DragFileInfo info = dataObject.FileInfoList[index];

                FILEDESCRIPTOR fd = new FILEDESCRIPTOR();
                fd.cFileName = info.FileName;

                // The write time is converted to a UTC FILETIME and split into two 32-bit halves.
                long lTime = info.WriteTime.ToFileTimeUtc();
                fd.ftLastWriteTime.dwHighDateTime = (int)(lTime >> 32);
                fd.ftLastWriteTime.dwLowDateTime = (int)(lTime & 0xFFFFFFFF);

                // Example: a 5,000,000,000-byte file gives nFileSizeHigh 1 and nFileSizeLow
                // 705,032,704.
                fd.nFileSizeHigh = (uint)(info.FileSize >> 32);
                fd.nFileSizeLow = (uint)(info.FileSize & 0xFFFFFFFF); ;
                fd.dwFlags = FD_WRITESTIME | FD_FILESIZE | FD_PROGRESSUI | FD_UNICODE;

                // The struct is marshalled into CoTaskMem and copied out as bytes; the unmanaged
                // block is freed in finally even if marshalling throws.
                int size = Marshal.SizeOf(fd);
                IntPtr destination = Marshal.AllocCoTaskMem(size);
                byte[] destinationArray = new byte[size];
                try
                {
                    Marshal.StructureToPtr(fd, destination, true);
                    Marshal.Copy(destination, destinationArray, 0, size);
                }
                finally
                {
                    Marshal.FreeCoTaskMem(destination);
                }

                memory.Write(destinationArray, 0, destinationArray.Length);
            }
            return memory;
        }
        #endregion Internal helpers
    }
}
