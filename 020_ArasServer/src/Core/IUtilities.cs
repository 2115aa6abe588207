/*
 * Shared server helpers: id generation, AML application, identity lookup, date parsing and
 * transaction rollback.
 */
using System;
using System.Xml;

namespace Aras.Server.Core
{
  internal interface IUtilities
  {
    string NewId();
    void RollbackTransactionsAndThrowException(string faultString);
    /// <summary>
    /// Declared void with a response document parameter, so output is written into
    /// passedResponseDom.
    /// </summary>
    void ApplyAML(XmlDocument amlDom, XmlDocument passedResponseDom);
    string GetSystemIdentity(string systemIdentityName, XmlElement item);
    WhereClauseHelper WhereClauseHelper { get; }
    DateTime ParseDate(ItemTypeInfo itemType, XmlElement item, string itemId, string propName, string propvalue);
    string GetIdentityIdByUserId(string userId);
  }
}
