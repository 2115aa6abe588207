/*
 * Looks up strings by name from the assembly's UtilsStrings resources through one shared
 * ResourceManager, and GetString returns null for a name that is not found.
 */
using System.Resources;
namespace Aras.Client.Controls {
    internal static class UtilsResourceManager {
        public static string GetString(string str) {
            return _resourceManager.GetString(str);
        }
        private static ResourceManager _resourceManager = new ResourceManager("Aras.Client.Controls.UtilsStrings", typeof(UtilsResourceManager).Assembly);
    }
} // namespace Aras.Client.Controls
