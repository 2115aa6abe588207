namespace Aras.ConversionFramework.Models
{
    /// <summary>
    /// Conversion task package file.
    /// </summary>
    internal class File : DAL.ItemContext
    {
        /// <summary>
        /// A property that returns file file_type
        /// </summary>
        internal string FileType
        {
            // Returns an empty string when file_type is not set.
            get { return this.Item.getProperty("file_type", ""); }
        }
    }
}
