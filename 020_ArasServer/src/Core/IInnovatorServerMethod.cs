using System.Diagnostics.CodeAnalysis;
using System.Xml;
using Aras.IOM;

namespace Aras.Server.Core
{
    /// <summary>
    /// A server method (a Method item compiled by the Evaluator); results are written into outDom.
    /// </summary>
    public interface IInnovatorServerMethod
    {
        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
        void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, XmlDocument outDom);
    }
}
