/*
 * Looks up localized strings by key from the calendar.ColorDialogStrings resources in this
 * assembly, such as the combo tooltip.
 */
using System.Text;
using System.Resources;
using System.Reflection;

namespace calendar
{
    static class ColorDialogResourceManager
    {
        public static string GetString(string str)
        {
            return _resourceManager.GetString(str);
        }
        static ResourceManager _resourceManager = new ResourceManager("calendar.ColorDialogStrings", typeof(ColorDialogResourceManager).Assembly);
    }
}
