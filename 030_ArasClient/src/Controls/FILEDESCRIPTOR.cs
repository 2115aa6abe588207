/*
 * Declares a sequentially laid out, Unicode-marshaled description of one file: flags, class id,
 * size and point, attributes, three timestamps, a size split into two 32-bit halves, and a name
 * stored inline.
 */
using System;
using System.Drawing;
using System.Drawing.Design;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace Aras.Client.Controls
{
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct FILEDESCRIPTOR
    {
        internal uint dwFlags;
        internal Guid clsid;
        internal Size sizel;
        internal Point pointl;
        internal uint dwFileAttributes;
        internal System.Runtime.InteropServices.ComTypes.FILETIME ftCreationTime;
        internal System.Runtime.InteropServices.ComTypes.FILETIME ftLastAccessTime;
        internal System.Runtime.InteropServices.ComTypes.FILETIME ftLastWriteTime;
        /// <summary>
        /// The full size is high * 2^32 + low, so a file of 5368709120 bytes has nFileSizeHigh 1
        /// and nFileSizeLow 1073741824.
        /// </summary>
        internal uint nFileSizeHigh;
        internal uint nFileSizeLow;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
        internal string cFileName;
    }
}
