/*
 * Reads localized strings from the Converter.Strings resources in this assembly through one shared
 * ResourceManager.
 */
using System;
using System.Text;
using System.Resources;

namespace Converter
{
    static class ConverterResourceManager
    {
        static private ResourceManager _resourceManager = new ResourceManager("Converter.Strings", typeof(ConverterResourceManager).Assembly);

        static public string GetString(string str)
        {
            return _resourceManager.GetString(str);
        }
    }
}
