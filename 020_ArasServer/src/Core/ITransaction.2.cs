/*
 * Transaction hooks record a promote email and a post-method for an item's state transition.
 */
using System.Xml;

namespace Aras.Server.Core
{
    internal interface ITransaction
    {
        bool TransactionAddPromoteEmail(string stateId, string transactionId, string reqXml);
        void TransactionAddPostMethod(XmlElement item, string action, string newStateId, string transitionId);
    }
}
