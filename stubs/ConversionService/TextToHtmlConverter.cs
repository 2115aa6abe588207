// Stand-in for the converters that the outside conversion server hosts: it turns each file of the
// task into an HTML page that shows the file's text (kind "html").
using System.Collections.Generic;
using System.IO;
using System.Net;
using Aras.ConversionFramework.Converter;

namespace ConversionServiceStub
{
    internal sealed class TextToHtmlConverter : VaultFileConverter
    {
        protected override IList<FileInfo> Convert(IDictionary<string, FileInfo> filePaths)
        {
            var result = new List<FileInfo>();
            foreach (FileInfo file in filePaths.Values)
            {
                var target = new FileInfo(file.FullName + ".html");
                string name = WebUtility.HtmlEncode(file.Name);
                string text = WebUtility.HtmlEncode(File.ReadAllText(file.FullName));
                File.WriteAllText(target.FullName, "<!DOCTYPE html>\n<html><head><meta charset=\"utf-8\"><title>" + name + "</title></head>\n<body><pre>" + text + "</pre></body></html>\n");
                result.Add(target);
            }
            return result;
        }

        protected override string GetFileKind(FileInfo file)
        {
            return "html";
        }

        protected override void Dispose(bool disposing)
        {
        }
    }
}
