/*
 * Returns the login names of users linked through Alias relationships to a comma-separated list of
 * identity ids. The ids are passed through Permissions.GetIdentitiesCollection with false as its
 * third argument. The result fills an "in" condition on related_id. The get writes straight into
 * outDom, a fault there is rethrown, and the Relationships parts are then removed from each
 * returned user.
 */
using System;
using System.Xml;

namespace Aras.Server.Core{
  internal class GetUsersByIdentityIds : CCProxy, IInternalMethod{
    internal GetUsersByIdentityIds(CallContext callContext):base(callContext){ }

    public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData){
      XmlElement appItem = this.CCO.XML.GetNotNullRequestItem(inDom);
      string strIdentityId = XML.GetNodeElement(appItem, "identity_ids");

      // Both a missing element and an empty value end the call before any database work.
      if (string.IsNullOrEmpty(strIdentityId)){
        throw new ArgumentException("identity_ids");
      }

      // The raw text is split on commas only, so "A, B" yields "A" and " B" as given.
      var identitiesCollection = Server.Security.Permissions.GetIdentitiesCollection(
        this.CCO.DB.InnDatabase,
        strIdentityId.Split(Convert.ToChar(",")),
        false).ToArray();

      System.Xml.XmlDocument dom = this.CreateXMLDocument();
      dom.LoadXml("<Item type='User' action='get' select='login_name' orderBy='login_name'>" +
        "\t<Relationships>" +
        "\t\t<Item type='Alias' action='get' select='id'>" +
        "\t\t\t<related_id condition='in'>" + string.Join(",", identitiesCollection) + "</related_id>" +
        "\t\t</Item>" +
        "\t</Relationships>" +
        "</Item>");

      this.CCO.GetItem.GetItemInternal(dom, outDom);
      // A fault from the get is raised as an exception instead of being returned as a normal
      // response.
      if (this.CCO.XML.HasFault(outDom, true)){
        throw new InnovatorServerException(outDom);
      }
      // Remove Relationship nodes
      var enumerator = outDom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item/Relationships").GetEnumerator();
      try{
        while(enumerator.MoveNext()){
          XmlElement relationshipsElement = (XmlElement)enumerator.Current;
          relationshipsElement.ParentNode.RemoveChild(relationshipsElement);
        }
      } finally{
        // This disposes the enumerator when it supports IDisposable, including after an exception
        // during removal.
        IDisposable disposable = enumerator as IDisposable;
        if(disposable != null) disposable.Dispose();
      }
    }
  }
}
