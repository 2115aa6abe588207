/*
 * Answers license requests by passing a request item to the server configuration's license lookup
 * and writing out the resulting response document. A POST body supplies the item, while any other
 * method uses an empty Item element. It relies on the base handler's Init having created CCO,
 * which happens before Load.
 */
using Aras.Server.Core;
using Aras.Server.Security;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Web;
using System.Xml;

namespace Aras.Server.Core
{
  ///<summary>
  /// Handles License request
  ///</summary>
  public class LicenseHttpHandler : BaseHttpHandler
  {
    ///<summary>
    /// Page_OnLoad
    ///</summary>
    private void Page_OnLoad(Object sender, EventArgs e)
    {
      XmlElement notNullRequestItem = null;
      XmlDocument requestDom = XML.CreateNewXMLDocument();
      XmlDocument responseDom = XML.CreateNewXMLDocument();

      if (0 == Operators.CompareString(Request.HttpMethod, "POST", false))
      {
        requestDom.Load(CCO.Request.InputStream);
        notNullRequestItem = CCO.XML.GetNotNullRequestItem(requestDom);
      }
      else
      {
        // Non-POST requests have no body to parse.
        requestDom.LoadXml("<Item/>");
        notNullRequestItem = requestDom.DocumentElement;
      }
      InnovatorServerConfig ServerConfig = InnovatorServerConfig.GetServerConfig();
      ServerConfig.GetLicenseInfo(notNullRequestItem, responseDom);
      XMLResponse response = new XMLResponse(responseDom);
      response.EmitResponse(CCO);
    }

    ///<summary>
    /// Constructor.
    ///</summary>
    public LicenseHttpHandler()
    {
      this.Load += new EventHandler(this.Page_OnLoad);
    }
  }
}
