/*
 * Static helpers that copy a directory tree, or one directory's image files, into XML elements
 * used by the image browser views.
 */
using System;
using System.Globalization;
using System.IO;
using System.Xml;

namespace Aras.Client.Core.ImageBrowser
{
    internal class Utils
    {
        private Utils() {}

        public static void ReadDirectoryRecursive(DirectoryInfo directoryInfo, XmlElement xParentDir)
        {
            // A missing directory adds nothing instead of throwing.
            if (!directoryInfo.Exists) return;

            DirectoryInfo[] dirs = directoryInfo.GetDirectories();
            foreach (DirectoryInfo dir in dirs)
            {
                // Subdirectories whose names start with an underscore are skipped, along with
                // everything below them.
                if (dir.Name.StartsWith("_", StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }

                XmlElement xDir = xParentDir.OwnerDocument.CreateElement("directory");
                xDir.SetAttribute("name", dir.Name);

                // Each child's path is its parent's rootRelativePath plus its own name, falling
                // back to the scanned directory's name when the parent has none. For example,
                // parent "Images" gives "Images/icons", then "Images/icons/small".
                string rootRelativePath = xParentDir.GetAttribute("rootRelativePath");
                if (string.IsNullOrEmpty(rootRelativePath))
                {
                    rootRelativePath = directoryInfo.Name;
                }

                string path = String.Format(CultureInfo.InvariantCulture, @"{0}/{1}", rootRelativePath, dir.Name);
                xDir.SetAttribute("rootRelativePath", path);


                xParentDir.AppendChild(xDir);
                ReadDirectoryRecursive(dir, xDir);
            }
        }

        public static void ReadDirectoryFiles(DirectoryInfo directoryInfo, XmlElement xDirectory)
        {
            if (!directoryInfo.Exists) return;
            FileInfo[] files = directoryInfo.GetFiles();
            foreach (FileInfo file in files)
            {
                string ext = file.Extension.ToUpper(CultureInfo.InvariantCulture);
                // Only .jpeg, .jpg, .gif and .svg files are listed, matched in any casing;
                // subdirectories are not searched.
                if (ext == ".JPEG" | ext == ".JPG" | ext == ".GIF" | ext == ".SVG")
                {
                    XmlElement xFile = xDirectory.OwnerDocument.CreateElement("file");
                    xFile.SetAttribute("name", file.Name);
                    // The extension attribute is upper case without the dot, so "photo.Jpg" gives
                    // "JPG"; filelength is the size in bytes.
                    xFile.SetAttribute("extension", ext.Replace(".", ""));
                    xFile.SetAttribute("filelength", Convert.ToString(file.Length, CultureInfo.InvariantCulture));
                    xDirectory.AppendChild(xFile);
                }
            }
        }
    }
}
