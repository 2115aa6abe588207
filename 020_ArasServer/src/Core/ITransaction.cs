/*
 * Adds a promote email (reporting a bool) or a post method for an item to a transaction.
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
