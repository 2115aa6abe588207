namespace Aras.Server.Core
{
    /// <summary>
    /// Namespaces of the XML the server writes.
    /// </summary>
    internal static class ServerXmlNamespaces
    {
        /// <summary>
        /// The af: elements that detail a SOAP fault (failed item, property, permission, licence).
        /// </summary>
        internal const string FaultDetail = "http://www.aras.com/InnovatorFault";
    }
}
