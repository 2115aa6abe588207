/*
 * Maps absolute image URIs to embedded image resource names, building the table once when the
 * class is first used, and returns the matching resource as a stream. Keys are upper-cased on
 * insert and on lookup, so matching ignores case. An unmatched URL gives null.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Text.RegularExpressions;

namespace Aras.Client.Controls
{
    static class EmbeddedResourceImage
    {
        static private Dictionary<string, string> _image_map = InitImageMap();

        static private Dictionary<string, string> InitImageMap()
        {
            Dictionary<string, string> result = new Dictionary<string, string>();

            // For this namespace the prefix is Aras.Client.Controls.Images. Manifest resource
            // names use dots where folders would be.
            string packageImageResourcePath = typeof(EmbeddedResourceImage).Namespace + ".Images";

            Uri baseUri = new Uri(Assembly.GetExecutingAssembly().CodeBase);
            string[] resources = Assembly.GetExecutingAssembly().GetManifestResourceNames();
            foreach (string resource in resources)
            {
                if (resource.EndsWith(".gif", StringComparison.OrdinalIgnoreCase)
                        | resource.EndsWith(".jpg", StringComparison.OrdinalIgnoreCase)
                        | resource.EndsWith(".png", StringComparison.OrdinalIgnoreCase)
                        | resource.EndsWith(".bmp", StringComparison.OrdinalIgnoreCase))
                {
                    string relative_path = null;
                    // The prefix and its trailing dot are removed by length and not checked, so
                    // every image resource must sit under that prefix.
                    string resource_path = resource.Substring(packageImageResourcePath.Length + 1);
                    if (resource_path.StartsWith("cbin.icons.", StringComparison.OrdinalIgnoreCase))
                    {
                        // Example: cbin.icons.save.gif becomes icons\save.gif, beside the
                        // assembly.
                        relative_path = "icons\\" + resource_path.Substring("cbin.icons.".Length);
                    }
                    else if (resource_path.StartsWith("solutions.", StringComparison.OrdinalIgnoreCase)
                            | resource_path.StartsWith("images.icons.", StringComparison.OrdinalIgnoreCase)
                            | resource_path.StartsWith("images.logos.", StringComparison.OrdinalIgnoreCase))
                    {
                        // Cutting the four-character extension (each accepted extension has four
                        // characters) finds the dot before the file name. resFolder is everything
                        // up to and including that dot.
                        int last_index = resource_path.Substring(0, resource_path.Length - 4).LastIndexOf('.');
                        string resFolder = resource_path.Substring(0, last_index + 1);
                        resource_path = resource_path.Replace(resFolder, "");
                        Regex pathRegex = new Regex(@"\.(_|)");
                        // A dot, or a dot followed by an underscore, becomes a backslash. Example:
                        // images.icons._16x16.open.png yields ..\images\icons\16x16\open.png.
                        resFolder = pathRegex.Replace(resFolder, @"\");
                        //Use two-dot, because place of resources can be different
                        relative_path = @"..\" + resFolder + resource_path;
                    }
                    if (relative_path != null)
                    {
                        Uri absUri = new Uri(baseUri, relative_path);
                        // A duplicate key throws here, and that fails the type's initialization.
                        result.Add(absUri.AbsoluteUri.ToUpperInvariant(), resource);
                    }
                }
            }
                       
            return result;
        }

        internal static Stream GetResourceImage(string url)
        {
            string resource;
            if (_image_map.TryGetValue(url.ToUpperInvariant(), out resource))
            {
                return Assembly.GetExecutingAssembly().GetManifestResourceStream(resource);
            }
            return null;
        }

    }

}
