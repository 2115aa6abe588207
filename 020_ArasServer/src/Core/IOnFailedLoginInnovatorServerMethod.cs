using System.Diagnostics.CodeAnalysis;
using System.Xml;
using Aras.IOM;

namespace Aras.Server.Core
{
    /// <summary>
    /// Server method run by the FailedLogin system event.
    /// </summary>
    public interface IOnFailedLoginInnovatorServerMethod
    {
        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
        void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, FailedLoginEventArgs eventData, XmlDocument outDom);
    }
}
