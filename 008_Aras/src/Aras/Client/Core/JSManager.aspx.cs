/*
 * Serves one combined JavaScript or CSS response built from files listed in
 * IncludeNamespaceConfig.xml. Each request loads the config, replaces a browser marker in src
 * attributes with a per-browser folder, then resolves the comma-separated "classes" and "files"
 * query values to config entries. Each entry's dependencies are appended before the entry itself,
 * each source file at most once, with files skipped whose OS, browser or version conditions fail.
 * CSS content has its url() references rewritten. The response is marked publicly cacheable for a
 * year, varies by User-Agent, and carries an ETag hashed from the body.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml;
using System.Xml.XPath;
using Aras.Net;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Client.Core
{
    public class JSManager : System.Web.UI.Page
    {
        /// <summary>
        /// Root folder for every src value in the config; file names are appended to it as they
        /// stand.
        /// </summary>
        private readonly string jsCssPath = HttpRuntime.AppDomainAppPath + "javascript\\";
        /// <summary>
        /// Source paths already written to the reply. It is shared by top-level items and
        /// dependencies, so a file needed by several classes is emitted once, at its first
        /// position.
        /// </summary>
        private List<string> loadedFiles = new List<string>();
        private const string BrowserCodeMarker = "{BrowserCodeJSPath}";

        XmlDocument namespaceConfig = WindowsAuthenticationHelper.CreateXmlDocument();
        string includeNamespaceConfig;
        /// <summary>
        /// Accumulates the bundle in the order items are resolved.
        /// </summary>
        StringBuilder reply = new StringBuilder();
        private string browserCodeJSPath;
        /// <summary>
        /// Overwritten by every resolved item, so the content type follows whichever item was
        /// resolved last.
        /// </summary>
        private bool isCSSRequest = false;

        private BrowserInfo browserInfo;

        public JSManager()
        {
            browserInfo = new BrowserInfo(HttpContext.Current.Request.UserAgent);
            // For BrowserCode "ch" this gives ..\BrowserCode\ch\javascript, the text substituted
            // for the marker in config src attributes.
            browserCodeJSPath = string.Format(CultureInfo.InvariantCulture, "..\\BrowserCode\\{0}\\javascript", browserInfo.BrowserCode);

            this.includeNamespaceConfig = jsCssPath + "IncludeNamespaceConfig.xml";
        }

        /// <summary>
        /// Derives a short browser code, a major.minor version and a platform name from the
        /// User-Agent string. All three stay empty when the agent is empty or matches no pattern.
        /// </summary>
        private sealed class BrowserInfo
        {
            public string BrowserCode { get; private set; }
            public string Version { get; private set; }
            public string Platform { get; private set; }

            public BrowserInfo(string userAgent)
            {
                this.BrowserCode = string.Empty;
                this.Version = string.Empty;
                this.Platform = string.Empty;

                if (string.IsNullOrEmpty(userAgent))
                {
                    return;
                }
                
                // Descriptors are tried in list order, and within each its patterns in order; the
                // first match wins, so list order is the priority.
                foreach (var browserDescriptor in this._browserDescriptors) //contains pairs key+regex
                {
                    List<string> regexes = browserDescriptor.Item2;
                    foreach (string regex in regexes)
                    {
                        Match m = Regex.Match(userAgent, regex);
                        if (m.Success)
                        {
                            this.BrowserCode = browserDescriptor.Item1;
                            // The captured version is cut to at most two dot-separated parts:
                            // "49.0.2623.112" becomes "49.0", while "11" stays "11".
                            this.Version = Regex.Match(m.Groups[1].Value, @"[^.]+(?:\.[^.]+){0,1}").Value;

                            // The platform is set only when a browser pattern matched, and "Win"
                            // is tested first.
                            if (userAgent.Contains("Win"))
                            {
                                this.Platform = "Windows";
                            }
                            else if (userAgent.Contains("Mac_PowerPC") || userAgent.Contains("Macintosh"))
                            {
                                this.Platform = "MacOS";
                            }
                            else
                            {
                                this.Platform = "Unknown";
                            }
                            return;
                        }
                    }
                }
            }

            //pairs: code -> regex to detect corresponding browser
            private readonly List<Tuple<string, List<string>>> _browserDescriptors = new List<Tuple<string, List<string>>>()
                {
                    new Tuple<string, List<string>>("ch", new List<string>(){@"Chrome\/(\S+)"}),
                    new Tuple<string, List<string>>("ff", new List<string>(){@"Firefox\/(\S+)"}),
                    new Tuple<string, List<string>>("ie", new List<string>(){@"MSIE (\S+);", @"Trident\/.*rv:([0-9]{1,}[\.0-9]{0,})"}),
                    new Tuple<string, List<string>>("sa", new List<string>(){@"Version\/(\S+).* Safari\/\S+"})
                };
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // The config is reloaded from disk on every request, so marker replacement always
            // starts from the raw file.
            namespaceConfig.Load(includeNamespaceConfig);
            XPathNavigator navigator = namespaceConfig.CreateNavigator();
            // Selects every src attribute in the document that contains the marker, whatever its
            // element.
            XPathNodeIterator selectNodes = navigator.Select("//@src[contains(.,'" + BrowserCodeMarker + "')]");
            while (selectNodes.MoveNext())
            {
                selectNodes.Current.SetValue(selectNodes.Current.Value.Replace(BrowserCodeMarker, this.browserCodeJSPath));
            }

            // Classes are appended before files, so class content comes first in the bundle.
            this.AppendClassesToReply(Request.Params["classes"]);
            this.AppendFilesToReply(Request.Params["files"]);

            // This local shadows the reply field; from here on the text is fixed.
            var reply = this.reply.ToString();
            string eTag = null;
            using (var md5 = MD5.Create())
            {
                // The ETag depends only on the body bytes, so two browsers that receive identical
                // content get the same tag.
                eTag = Convert.ToBase64String(md5.ComputeHash(Encoding.UTF8.GetBytes(reply)));
            }

            this.Response.ContentType = (isCSSRequest ? "text/css" : "text/javascript");

            // Content differs per browser through the marker path and the conditions, so caches
            // must key on User-Agent; omitting "Vary: *" keeps the response cacheable.
            this.Response.Cache.VaryByHeaders["User-Agent"] = true;
            this.Response.AddHeader("Vary", "User-Agent");
            this.Response.Cache.SetOmitVaryStar(true);
            // Uses the file dependencies registered in GetFileContent, so this only has effect
            // after the reply has been built.
            this.Response.Cache.SetLastModifiedFromFileDependencies();
            this.Response.Cache.SetCacheability(HttpCacheability.Public);
            this.Response.Cache.SetETag(eTag);
            this.Response.Cache.SetExpires(DateTime.Now.AddYears(1));

            Response.Write(reply);
        }

        #region helper methods

        /// <summary>
        /// Wraps the file text with a comment header that names it. A missing file yields a comment
        /// in place of an exception, and that comment syntax is valid in both JS and CSS.
        /// </summary>
        private string GetFileContent(string fileName)
        {
            string data = string.Empty;
            string fileFullName = this.jsCssPath + fileName;

            if (File.Exists(fileFullName))
            {
                data = Environment.NewLine + "/** " + fileName + " **/" + Environment.NewLine;
                using (StreamReader sr = new StreamReader(fileFullName))
                {
                    data += sr.ReadToEnd();
                }

                // Registers the file so the cache Last-Modified value tracks it.
                Response.AddFileDependency(fileFullName);
                return data;
            }
            else
            {
                // return an error message to show up in the browser's console window
                return Environment.NewLine + "/** Error occured: \"" + fileName + "\" not found **/" + Environment.NewLine;                
            }
        }

        /// <summary>
        /// Returns the node's src only when all of its conditions pass, and an empty string
        /// otherwise. The conditions are regexes tested with IsMatch, so a pattern may match any
        /// part of the value.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        private string GetFileSrc(XmlNode itemNode)
        {
            string result = string.Empty;
            if (itemNode == null)
            {
                return result;
            }

            XmlAttribute attr = itemNode.Attributes["src"];
            if (attr == null || string.IsNullOrEmpty(attr.Value))
            {
                return result;
            }

            XmlAttribute osCondition = itemNode.Attributes["os_condition"];
            if (osCondition != null && !Regex.IsMatch(
                this.browserInfo.Platform, 
                osCondition.Value, 
                RegexOptions.IgnoreCase | RegexOptions.CultureInvariant)
            )
            {
                return result;
            }

            XmlAttribute browserCodeCondition = itemNode.Attributes["browser_code_condition"];
            bool isTrue = true;
            if (browserCodeCondition != null)
            {
                // The minimum version is checked only when the browser code matches; a
                // non-matching code rejects the node outright.
                if (Regex.IsMatch(
                    this.browserInfo.BrowserCode,
                    browserCodeCondition.Value,
                    RegexOptions.IgnoreCase | RegexOptions.CultureInvariant)
                )
                {
                    XmlAttribute versionCondition = itemNode.Attributes["min_version_condition"];
                    if (versionCondition != null)
                    {
                        try
                        {
                            // Version "49.0" against min_version_condition "45" gives 49 >= 45, so
                            // true. An empty or unparsable version lands in the catch and rejects
                            // the node.
                            isTrue = float.Parse(this.browserInfo.Version, CultureInfo.InvariantCulture) >= float.Parse(versionCondition.Value, CultureInfo.InvariantCulture);
                        }
                        catch (Exception)
                        {
                            isTrue = false;
                        }
                    }
                }
                else
                {
                    return result;
                }
            }

            if (!isTrue)
            {
                return result;
            }

            return attr.Value;
        }

        /// <summary>
        /// A dependency with no usable src, whether it has none or its conditions failed, is
        /// treated as a reference to another class or file, looked up by its element name and its
        /// name attribute. GetAttribute returns an empty string when name is absent, which then
        /// matches nothing.
        /// </summary>
        private void AppendItemDependenciesToReply(XmlNode classOrFileNode)
        {
            //node has no dependencies
            XmlNodeList dependenciesNodes = classOrFileNode.SelectNodes("./dependencies/*");
            if (dependenciesNodes == null)
            {
                return;
            }
            string sDependencySrc;
            string sDependencyClass;
            string fileContent;
            foreach (XmlElement dependencyNode in dependenciesNodes)
            {
                sDependencySrc = GetFileSrc(dependencyNode);
                if (string.IsNullOrEmpty(sDependencySrc)) // load all in "class/file"
                {
                    sDependencyClass = dependencyNode.LocalName;
                    this.AppendItemWithDependenciesToReply(sDependencyClass, dependencyNode.GetAttribute("name"));
                }
                else if (!this.loadedFiles.Contains(sDependencySrc))
                {
                    this.loadedFiles.Add(sDependencySrc);      
                    fileContent = this.GetFileContent(sDependencySrc);
                    // The flag is read after any earlier recursive calls, so it reflects the most
                    // recently resolved item.
                    if (this.isCSSRequest)
                    {
                        fileContent = FixUrls(fileContent, sDependencySrc);
                    }
                    this.reply.Append(fileContent);
                }
            }                     
        }

        private void AppendClassesToReply(string classesNameList)
        {
            if (string.IsNullOrEmpty(classesNameList))
            {
                return;
            }
            // Entries are not filtered, so "a,,b" also looks up an empty name.
            string[] classes = classesNameList.Split(',');
            foreach (string className in classes)
            {
                this.AppendItemWithDependenciesToReply("class", className);
            }
        }

        private void AppendFilesToReply(string fileNamesList)
        {
            if (string.IsNullOrEmpty(fileNamesList))
            {
                return;
            }
            string[] fileNames = fileNamesList.Split(',');
            foreach (string fileName in fileNames)
            {
                this.AppendItemWithDependenciesToReply("file", fileName);
            }
        }

        /// <summary>
        /// Takes the first config node of the requested kind, under any namespace element, whose
        /// name equals the trimmed text exactly, case included. Unknown names are ignored without
        /// any output.
        /// </summary>
        private void AppendItemWithDependenciesToReply(string typeOfItem, string classOrFileName)
        {
            classOrFileName = classOrFileName.Trim();
            
            XmlNode classOrFileNode = null;
            XmlNodeList candidateNodes = this.namespaceConfig.SelectNodes("/IncludeNamespaces/*/" + typeOfItem);
            if (candidateNodes != null)
            {
                foreach (XmlNode candidateNode in candidateNodes)
                {
                    XmlAttribute nameAttr = candidateNode.Attributes == null ? null : candidateNode.Attributes["name"];
                    if (nameAttr != null && nameAttr.Value == classOrFileName)
                    {
                        classOrFileNode = candidateNode;
                        break;
                    }
                }
            }
            if (classOrFileNode == null)
            {
                return;
            }
            // The CSS mode comes from the parent element being CSSNamespace, compared
            // case-insensitively.
            this.isCSSRequest = string.Equals(classOrFileNode.ParentNode.Name, "CSSNamespace", StringComparison.OrdinalIgnoreCase);
            // Dependencies are written before the item itself, so they precede it in the bundle.
            this.AppendItemDependenciesToReply(classOrFileNode);
            
            string sClassOrFileSrc = this.GetFileSrc(classOrFileNode);

            if (!string.IsNullOrEmpty(sClassOrFileSrc) && !this.loadedFiles.Contains(sClassOrFileSrc))
            {
                this.loadedFiles.Add(sClassOrFileSrc);
                string fileContent = this.GetFileContent(sClassOrFileSrc);                
                if (this.isCSSRequest)
                {
                    fileContent = FixUrls(fileContent, sClassOrFileSrc);
                }
                this.reply.Append(fileContent);
            }

        }

        /// <summary>
        /// Prefixes url() references in CSS with the folder of the source path, using only
        /// backslash as the separator. For "styles\common.css", the text " url('img/a.png')"
        /// becomes " url('styles/img/a.png')". A path with no backslash leaves content unchanged.
        /// </summary>
        internal static string FixUrls(string content, string path)
        {
            var pathPart = "";
            if (path != null && path.Split('\\').Count() != 1)
            {
                pathPart = path.Remove(path.LastIndexOf('\\')).Replace('\\', '/') + "/";
            }
            // A match needs one non-alphanumeric character before "url(", so a url( at the very
            // start of the content is left alone. The lookahead skips a match when "data:image"
            // appears later on the same line.
            content = Regex.Replace(content,
              @"(?<before>[^a-z0-9])(url\()\s?(?<character>'|""|\s?)(?<symbols>(?!.*data:image)([^\#\)]+))",//all before ')' e.g. there is no '#' (ResIndModeler#CCEUI.CSS.ResindCommon.css ). Ignore if data:image.
              "${before}url(${character}" + pathPart + "${symbols}",
              RegexOptions.IgnoreCase | RegexOptions.Compiled);

            return content;
        }
        #endregion
    }
}
