// Stand-in for a document-library server (the site that 023's connector talks to): its libraries
// and documents, kept on disk. Each folder under the DocumentRoot setting is a library, each file
// in it a document.
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Hosting;

namespace DocumentLibrary
{
	internal static class Store
	{
		internal static string Root
		{
			get { return HostingEnvironment.MapPath(ConfigurationManager.AppSettings["DocumentRoot"] ?? "~/App_Data/Libraries"); }
		}

		/// <summary>The site's address as the caller named it, e.g. http://127.0.0.1:8080/DocumentLibrary.</summary>
		internal static string SiteUrl(HttpRequest request)
		{
			return request.Url.GetLeftPart(UriPartial.Authority) + request.ApplicationPath.TrimEnd('/');
		}

		internal static string[] Libraries()
		{
			return Directory.GetDirectories(Root).Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal).ToArray();
		}

		/// <summary>A library's documents in name order; a document's ID is its position (from 1).</summary>
		internal static FileInfo[] Documents(string library)
		{
			string folder = LibraryFolder(library);
			if (folder == null) throw new ArgumentException("No such list: " + library);
			return new DirectoryInfo(folder).GetFiles().OrderBy(f => f.Name, StringComparer.Ordinal).ToArray();
		}

		internal static string LibraryFolder(string library)
		{
			return Libraries().Contains(library) ? Path.Combine(Root, library) : null;
		}
	}
}
