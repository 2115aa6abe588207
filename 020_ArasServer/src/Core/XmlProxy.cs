using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// The XML helpers of one call context (CallContext.XML).
    /// </summary>
    public class XmlProxy : XML
    {
        internal XmlProxy(CallContext callContext) : base(callContext)
        {
        }

        /// <summary>
        /// Adds the SOAP envelope, body and Result element to xmlDom and returns the Result element.
        /// </summary>
        public static XmlElement MakeBorders(XmlDocument xmlDom)
        {
            return XML.MakeBordersImplementation(xmlDom);
        }
    }
}
