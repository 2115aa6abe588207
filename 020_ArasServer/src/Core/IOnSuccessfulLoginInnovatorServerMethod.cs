using System.Diagnostics.CodeAnalysis;
using System.Xml;
using Aras.IOM;

namespace Aras.Server.Core
{
    /// <summary>
    /// Server method run by the SuccessfulLogin system event.
    /// </summary>
    public interface IOnSuccessfulLoginInnovatorServerMethod
    {
        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
        void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, SuccessfulLoginEventArgs eventData, XmlDocument outDom);
    }
}
