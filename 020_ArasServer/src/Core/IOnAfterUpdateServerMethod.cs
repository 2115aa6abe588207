using System.Diagnostics.CodeAnalysis;
using System.Xml;
using Aras.IOM;

namespace Aras.Server.Core
{
    /// <summary>
    /// Server method run for the onAfterUpdate server event.
    /// </summary>
    public interface IOnAfterUpdateServerMethod
    {
        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "FNC")]
        void FNCMethod(IServerConnection innovatorObjectArg, XmlDocument inDom, OnAfterUpdateEventArgs eventData, XmlDocument outDom);
    }
}
