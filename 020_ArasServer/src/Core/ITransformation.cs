/*
 * Produces a string from body; doEscape4Xml selects XML escaping of substituted text.
 */
using System.Xml;

namespace Aras.Server.Core
{
  internal interface ITransformation
  {
    string Substitution(string body, bool doEscape4Xml, string matchName, XmlElement xmlDom);
  }
}
