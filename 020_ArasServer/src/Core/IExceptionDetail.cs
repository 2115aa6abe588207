using System.Xml.XPath;

namespace Aras.Server.Core
{
    /// <summary>
    /// A detail written into a SOAP fault: the failed item, property, permission or licence.
    /// </summary>
    public interface IExceptionDetail
    {
        /// <summary>
        /// The name the detail is serialised under.
        /// </summary>
        string GetNameOfDetail { get; }

        IXPathNavigable ToXmlElement(IXPathNavigable faultDom);
    }
}
