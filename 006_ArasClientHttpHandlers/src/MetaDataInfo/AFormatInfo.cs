using System;
using System.Text;
using System.IO;
using System.Web;

namespace Aras.Client.HttpHandlers.MetaDataInfo
{
    /// <summary>
    /// Provides storing locale language info, saving/restoring that info in the json format.
    /// It's able to serialize derived classes with protected/internal/public fields.
    /// The format info (date/time/plural) can be initialized from existing object 
    /// 
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute]
    public abstract class AFormatInfo
    {
        /// <summary>
        /// Initializes an instance. No values are inlcuded to the object. 
        /// If values to be initialized from the default dojo.js file and specified dojo.js file (for localized 
        /// language), use ctor with parameter instead.
        /// </summary>
        internal AFormatInfo()
        {
        }

        /// <summary>Initializes an instance.
        /// If locale specified, initialize an object from the default dojo.js file and specified dojo.js file 
        /// (for localized language). If cannot find dojojs file for localization data, 
        /// it uses the default dojo.js file as the formatting data source.</summary>
        /// <param name="locale">ISO 639 and ISO 3166 combination, example: en-uk.</param>
        internal AFormatInfo(string locale)
        {
            //1. Mixin with root dojojs file if file exists
            AFormatInfo formatInfo = GetFormatInfoFromJson("root");
            // The root file is applied first and more specific locales override it. For "fi-fi"
            // the order is root, then "fi", then "fi-fi".
            if (formatInfo != null)
            {
                Mixin(formatInfo);
            }

            //2. Mixin with locale-dojo.js if exists
            string[] localeArr = locale.Split('-');
            string tmpLanguage = "";
            foreach (string curLocale in localeArr)
            {
                // Builds successively longer prefixes of the locale: "en", then "en-us".
                tmpLanguage = ("" != tmpLanguage) ? tmpLanguage + "-" + curLocale : curLocale ?? "";

                //formatInfo have to include only non-null vlaues, because of this null formatInfo is possible
                formatInfo = GetFormatInfoFromJson(tmpLanguage);
                if (formatInfo != null)
                {
                    // Mixin skips nulls, so a locale file only overrides the values it actually
                    // defines.
                    Mixin(formatInfo);
                }
            }
        }

        protected abstract string SourceDirectoryPath { get; }
        protected abstract string SourceFileName { get; }

        #region Mixin class values

        /// <summary>
        /// Saves the current values of all fields from the source object to current instance.
        /// </summary>
        /// <param name="source">source object to obtain fields and current values</param>
        public void Mixin(AFormatInfo source)
        {
            // Only fields declared on the most derived type are copied, and only non-public ones.
            // Fields inherited from a base class, and public fields, are not touched. The source
            // must be of that same type, or GetValue throws.
            var sourceFields = this.GetType().GetFields(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.DeclaredOnly);
            foreach(var field in sourceFields)
            {
                var fieldValue = field.GetValue(source);
                if (fieldValue != null)
                {
                    field.SetValue(this, fieldValue);
                }
            }
        }
        #endregion

        #region cloning function
        /// <summary>
        /// Creates new object with same fields and values copied to the new object
        /// </summary>
        /// <returns>new object of same type</returns>
        public object Clone()
        {
            // Activator needs a parameterless constructor it can reach on the concrete type.
            var clone = (AFormatInfo)Activator.CreateInstance(this.GetType());
            clone.Mixin(this);
            return clone;
        }
        #endregion

        #region Serialize/Deserialize methods

        public string ToJson()
        {
            return SerializeToJson(this);
        }

        /* serializes an object to the json string
         */
        private static string SerializeToJson(AFormatInfo formatInfo)
        {
            var ser = new System.Runtime.Serialization.Json.DataContractJsonSerializer(formatInfo.GetType());
            using (var ms = new MemoryStream())
            {
                ser.WriteObject(ms, formatInfo);
                return Encoding.UTF8.GetString(ms.ToArray());
            }
        }
        private AFormatInfo GetFormatInfoFromJson(string locale)
        {
            bool isRoot = string.Compare(locale, "root", StringComparison.OrdinalIgnoreCase) == 0;
            string sourceDirectory = SourceDirectoryPath;
            // The root file sits directly in the source directory; each locale file sits in a
            // subfolder named after the locale.
            string fileName = Path.Combine(sourceDirectory, (isRoot) ? "" : locale, SourceFileName);
            // The locale comes from the request, so a value such as "../x" must not let the
            // combined path leave the source directory.
            if (!IsInsideDirectory(sourceDirectory, fileName))
            {
                return null;
            }
            if (!File.Exists(fileName))
            {
                return null;
            }

            string jsonSource;
            using (var openStream = new FileStream(fileName, FileMode.Open, FileAccess.Read))
            {
                StreamReader sr = new StreamReader(openStream);
                jsonSource = sr.ReadToEnd();
                jsonSource = getPureJsonString(jsonSource, isRoot);
            }

            using (Stream srcStream = GenerateStreamFromString(jsonSource))
            {
                System.Runtime.Serialization.Json.DataContractJsonSerializer ser = new System.Runtime.Serialization.Json.DataContractJsonSerializer(this.GetType());
                return (AFormatInfo)ser.ReadObject(srcStream);
            }
        }

        private static bool IsInsideDirectory(string directory, string path)
        {
            // A trailing separator is added so that a sibling such as "dir2" is not taken as
            // inside "dir".
            string basePath = Path.GetFullPath(string.IsNullOrEmpty(directory) ? "." : directory);
            string separator = Path.DirectorySeparatorChar.ToString();
            if (!basePath.EndsWith(separator, StringComparison.Ordinal))
            {
                basePath += separator;
            }
            string fullPath = Path.GetFullPath(path);
            return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Converts string to the stream
        /// </summary>
        /// <param name="input">string to convert</param>
        /// <returns> stream </returns>
        private static Stream GenerateStreamFromString(string input)
        {
            var stream = new MemoryStream();
            // The writer is flushed but not disposed, because disposing it would close the stream
            // being returned.
            var writer = new StreamWriter(stream);
            writer.Write(input);
            writer.Flush();
            stream.Position = 0;
            return stream;
        }

        /// <summary>
        /// Extracts json string from js file
        /// </summary>
        /// <param name="dojoJsFileText"></param>
        /// <returns>extracted json string</returns>
        private static string getPureJsonString(string dojoJsFileText, bool removeRoot)
        {
            // Takes everything from the first "{" to the last "}". For example, "define({a:1});"
            // gives "{a:1}".
            int start = dojoJsFileText.IndexOf("{", StringComparison.OrdinalIgnoreCase);
            int end = dojoJsFileText.LastIndexOf("}", StringComparison.OrdinalIgnoreCase);
            if (start < 0 || end < 0 || start > end)
            {
                // A file with no brace pair cannot hold an object, so it fails here instead of in
                // the serializer.
                throw new ArgumentOutOfRangeException("Corrupted dojoJsFileText, " +
                    "start=" + start + ", end=" + end);
            }
            string jsonString = dojoJsFileText.Substring(start, end - start + 1);

            //extract from root 
            if (removeRoot)
            {
                // The root file wraps its data in an outer object, which is stripped off here. The
                // search starts after the first brace and ends before the last one, so
                // "{root:{a:1}}" gives "{a:1}".
                start = jsonString.IndexOf("{", 1, StringComparison.OrdinalIgnoreCase);
                end = jsonString.LastIndexOf("}", jsonString.Length - 2, StringComparison.OrdinalIgnoreCase);
                if (start < 0 || end < 0 || start > end)
                {
                    throw new ArgumentOutOfRangeException("Corrupted root dojoJsFileText, " +
                        "start=" + start + ", end=" + end);
                }
                jsonString = jsonString.Substring(start, end - start + 1);
            }

            return jsonString;
        }
        #endregion

    }
}
