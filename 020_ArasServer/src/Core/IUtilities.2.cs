/*
 * Server helpers cover id generation, rolling back transactions and then raising a fault, applying
 * AML into a response document, identity lookups, where-clause building and date parsing.
 */
using System;
using System.Xml;

namespace Aras.Server.Core
{
    internal interface IUtilities
    {
        string NewId();

        void RollbackTransactionsAndThrowException(string faultString);

        void ApplyAML(XmlDocument amlDom, XmlDocument passedResponseDom);

        string GetSystemIdentity(string systemIdentityName, XmlElement item);
        
        WhereClauseHelper WhereClauseHelper { get; }

        DateTime ParseDate(ItemTypeInfo itemType, XmlElement item, string itemId, string propName, string propvalue);

        string GetIdentityIdByUserId(string userId);
    }
}
