/*
 * Helpers for the transfer classes. They build a vault folder path from a file id, look up a
 * file's MIME type and type id on the application server, read that server's URL from application
 * state and create folders. The type lookup queries the server on each call and keeps answers in a
 * per-database Hashtable in the ASP.NET cache.
 */
using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Web;
using System.Web.Caching;
using System.Xml;
using Aras.Net;

namespace Aras.Server.FileExchange.BelvoVo
{
   internal class Utils
   {
      private const string InnovatorServerURL = "AppServerURL";

      private Utils()
      { }

      /// <summary>
      /// Appends VaultRecycleBin when asked, then the database name, then one folder per treeStruct
      /// entry, each taking that many of the next characters of fileId. For example, fileId ABCDEF
      /// with widths 1, 2 and 3 gives root/DB/A/BC/DEF. Widths that add up past the id length make
      /// Substring throw.
      /// </summary>
      internal static string GetFileDirectory(string rootDir, string dbName, string fileId, string[] treeStruct, bool isForRecycleBin)
      {
         string rv = rootDir;
         if (isForRecycleBin)
            rv = Path.Combine(rv, "VaultRecycleBin");

         rv = Path.Combine(rv, dbName);
         int index = 0;
         for (int i = 0; i < treeStruct.GetUpperBound(0) + 1; i++)
         {
            rv = Path.Combine(rv, fileId.Substring(index, Convert.ToInt32(treeStruct[i], CultureInfo.InvariantCulture)));
            index += Convert.ToInt32(treeStruct[i], CultureInfo.InvariantCulture);
         }
         return rv;
      }

      internal static string[] GetFileTypeInfo(string fileName, HttpContext httpContext, ICookieContainerProvider ccProvider,
         string dbName, SetHttpHeadersCallback callback, object data)
      {
         dbName = dbName + "_TRUArasTelrivex";
         // Place client type specific variables into their own cache.
         Hashtable cache = (Hashtable)httpContext.Cache[dbName];

         if (cache == null)
         {
            cache = Hashtable.Synchronized(new Hashtable());
            // A missing cache_flush_interval converts to 0, so the new table expires at once.
            // TimeSpan.Zero means there is no sliding expiration.
            int flushInterval = Convert.ToInt32(httpContext.Application["cache_flush_interval"],
               CultureInfo.InvariantCulture);

            DateTime expireAt = DateTime.Now.AddSeconds(flushInterval);
            httpContext.Cache.Insert(dbName, cache, null, expireAt, TimeSpan.Zero,
               CacheItemPriority.High, null);
         }

         string fileExt = GetFileExt(fileName);
         string[] typeInfo = GetFileTypeInfoFromServer(fileExt, httpContext, ccProvider, callback, data);
         // Only the first answer for an extension is stored; later answers are returned but do not
         // replace it.
         if (!cache.Contains(fileExt))
         {
            cache[fileExt] = typeInfo;
         }

         return typeInfo;
      }

      /// <summary>
      /// Returns an empty string when AppServerURL is unset, which makes the Uri constructor in
      /// GetFileTypeInfoFromServer throw.
      /// </summary>
      internal static string GetInnovatorServerUrl(HttpContext httpContext)
      {
         return Convert.ToString(httpContext.Application[InnovatorServerURL], CultureInfo.InvariantCulture);
      }

      private static string[] GetFileTypeInfoFromServer(string fileExt, HttpContext httpContext, ICookieContainerProvider ccProvider,
                                    SetHttpHeadersCallback callback, object data)
      {
         // A file without an extension skips the server query and gets the default MIME type with
         // an empty type id.
         if (string.IsNullOrEmpty(fileExt))
         {
            string defaultMimeType = "application/octet-stream";
            return new[] { defaultMimeType, string.Empty };
         }

         string appServerUrl = GetInnovatorServerUrl(httpContext);
         Uri appServerUri = new Uri(appServerUrl);
         // Splits any ]]> so that the extension cannot close the CDATA section early.
         string safeExt = fileExt.Replace("]]>", "]]]]><![CDATA[>");
         #region QueryType
         // Matches an extension stored alone or inside a comma-separated list. For pdf, the stored
         // values pdf, pdf,doc, doc,pdf and doc,pdf,txt all match.
         string queryType = "<Item type='FileType' action='get'>" +
                              "  <OR>" +
                              "  <extension condition='eq'><![CDATA[" + safeExt + "]]></extension>" +
                              "  <extension condition='like'><![CDATA[" + safeExt + ",%]]></extension>" +
                              "  <extension condition='like'><![CDATA[%," + safeExt + "]]></extension>" +
                              "  <extension condition='like'><![CDATA[%," + safeExt + ",%]]></extension>" +
                              "  </OR>" +
                              "</Item>";
         #endregion

         XmlDocument dom = RequestHelper.SendSyncRequest(appServerUri, queryType, ccProvider, callback, data);
         // Takes the first Item under Envelope/Body/Result, accepting either the SOAP envelope
         // namespace or no namespace.
         XmlElement item = (XmlElement)dom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");

         string mimeType;
         string typeId;
         // An unknown extension falls back to application/octet-stream with a null type id.
         if (item == null)
         {
            mimeType = "application/octet-stream";
            typeId = null;
         }
         else
         {
            mimeType = item.SelectSingleNode("mimetype") == null ? null : item.SelectSingleNode("mimetype").InnerText;

            typeId = item.GetAttribute("id");

            if (string.IsNullOrEmpty(mimeType))
               mimeType = "application/octet-stream";
         }

         return new[] { mimeType, typeId };
      }

      /// <summary>
      /// Returns the text after the last dot, lower-cased. a.tar.GZ gives gz, README and file. give
      /// an empty string, and .bashrc gives bashrc.
      /// </summary>
      private static string GetFileExt(string fileName)
      {
         var tokens = fileName.Split(new char[] { '.' });
         string fileExt = string.Empty;
         int upper = tokens.GetUpperBound(0);
         if (upper > 0)
         {
            fileExt = tokens[upper];
         }

         return fileExt.ToLower(CultureInfo.InvariantCulture);
      }

      internal static void CreateDirectoryIfNotExists(string path)
      {
         if (!Directory.Exists(path))
            Directory.CreateDirectory(path);
      }
   }
}
