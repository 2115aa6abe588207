// Stand-in for the document-library server's file access: GET reads and PUT writes a document at
// {site}/{library}/{file name}, as the ServerUrl of a list item names it.
using System;
using System.IO;
using System.Web;

namespace DocumentLibrary
{
	public class FileHandler : IHttpHandler
	{
		public bool IsReusable
		{
			get { return true; }
		}

		public void ProcessRequest(HttpContext context)
		{
			// "~/Shared Documents/a.txt" names library "Shared Documents" and file "a.txt".
			string[] parts = context.Request.AppRelativeCurrentExecutionFilePath.Substring(2).Split('/');
			string folder = parts.Length == 2 ? Store.LibraryFolder(parts[0]) : null;
			string name = parts.Length == 2 ? Path.GetFileName(parts[1]) : null;
			if (folder == null || string.IsNullOrEmpty(name) || name != parts[1])
			{
				context.Response.StatusCode = 404;
				return;
			}
			string path = Path.Combine(folder, name);
			if (context.Request.HttpMethod == "PUT")
			{
				bool existed = File.Exists(path);
				using (FileStream file = File.Create(path))
					context.Request.InputStream.CopyTo(file);
				context.Response.StatusCode = existed ? 200 : 201;
				return;
			}
			if (!File.Exists(path))
			{
				context.Response.StatusCode = 404;
				return;
			}
			context.Response.ContentType = "application/octet-stream";
			context.Response.AddHeader("Content-Length", new FileInfo(path).Length.ToString(System.Globalization.CultureInfo.InvariantCulture));
			context.Response.TransmitFile(path);
		}
	}
}
