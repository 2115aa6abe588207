using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// A server method built into the server: ApplyItemProxy runs it by class name in place of a
    /// Method item.
    /// </summary>
    internal interface IInternalMethod
    {
        void Main(XmlDocument inDom, XmlDocument outDom, object eventData);
    }
}
