/*
 * Fills responseDom with where-used results for itemDom over a database connection.
 */
using System.Xml;

namespace Aras.Server.Core
{
    internal interface IWhereUsedImplementation
    {
        void GetWhereUsed(XmlDocument itemDom, XmlDocument responseDom, InnovatorDatabase connection);
    }
}
