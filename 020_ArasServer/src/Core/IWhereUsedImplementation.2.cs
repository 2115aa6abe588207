/*
 * Fills a response document with where-used results for an item document.
 */
using System.Xml;

namespace Aras.Server.Core
{
    internal interface IWhereUsedImplementation
    {
        void GetWhereUsed(XmlDocument itemDom, XmlDocument responseDom, InnovatorDatabase connection);
    }
}
