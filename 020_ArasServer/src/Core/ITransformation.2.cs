/*
 * Substitutes values into a text body, optionally escaping them for XML.
 */
using System.Xml;

namespace Aras.Server.Core
{
    internal interface ITransformation
    {
        string Substitution(string body, bool doEscape4Xml,
                               string matchName, XmlElement xmlDom);
    }
}
