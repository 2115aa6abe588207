/*
 * Picks a format-info class by name and builds it for a locale, falling back to "en-us" when the
 * locale is not a usable culture.
 */
using System;

namespace Aras.Client.HttpHandlers.MetaDataInfo
{
    using System.Globalization;

    internal static class FormatHelper
    {
        #region "Members"

        private const string TypeFormat = "Aras.Client.HttpHandlers.MetaDataInfo.{0}FormatInfo";

        #endregion

        #region "Methods"

        internal static AFormatInfo GetFormat(string type, string locale)
        {
            try
            {
                // Only validates the name. A null locale throws ArgumentNullException, which this
                // catch also takes.
                CultureInfo.CreateSpecificCulture(locale);
            }
            catch (ArgumentException)
            {
                locale = "en-us";
            }
            string typeName = string.Format(TypeFormat, type);
            // Without an assembly name, GetType searches only the calling assembly and mscorlib.
            Type t = Type.GetType(typeName);
            if (null == t)
            {
                throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture, "Type'{0}' is not found.", typeName));
            }
            return (AFormatInfo)Activator.CreateInstance(t, new object[] { locale });
        } 

        #endregion
    }
}
