using System.Diagnostics.CodeAnalysis;
using System.Xml;
using Aras.IOM;

namespace Aras.Server.Core
{
    /// <summary>
    /// Server method run by the Logout system event.
    /// </summary>
    public interface IOnLogoutInnovatorServerMethod
    {
        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
        void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, LogoutEventArgs eventData, XmlDocument outDom);
    }
}
