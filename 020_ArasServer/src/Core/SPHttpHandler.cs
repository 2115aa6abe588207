/*
 * Serves as a non-reusable ASP.NET handler that prepares the server for a request and then hands
 * out stored network credentials for a document type. ProcessRequest must run first: it creates
 * the CallContext, starts the server and initializes the database, the permissions for the
 * session's user and the language context. GetDedicatedUserCredentials reads the document type
 * name from a request header and checks get permission on the matching SPDocumentLibraryDefinition
 * item through CheckPermissions. It then reads user, password and domain from that item's table.
 * Dispose releases the CallContext.
 */
using Aras.Server.Security;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Globalization;
using System.Net;
using System.Security.Principal;
using System.Web;
using System.Xml;

namespace Aras.Server.Core
{
  public class SPHttpHandler : IHttpHandler, IDisposable
  {
    private CallContext CCO;

    /// <summary>
    /// Not reusable, so each instance serves one request and CCO is set only by that request's call
    /// to ProcessRequest.
    /// </summary>
    public bool IsReusable
    {
      get { return false; }
    }

    public void Dispose()
    {
      Dispose(true);
      System.GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
      if ((disposing) && (CCO != null))
      {
        CCO.Dispose();
      }
    }

    public void ProcessRequest(HttpContext context)
    {
      CCO = new CallContext(context);

      CCO.Startup.InnovatorServerPreMain();
      CCO.DB.InitDataBase();
      
      System.Web.SessionState.HttpSessionState session = HttpContext.Current == null ? null : HttpContext.Current.Session; 
      // Falls back to the literal "userId" when there is no session or no arasUSERID entry.
      object userId = "userId";
      if (session != null)
        userId = session["arasUSERID"] == null ? "userId" : session["arasUSERID"];

      Aras.Server.Security.Permissions.Initialize(CCO, CCO.DB.GetDatabase(), userId.ToString());

      I18nSessionContext.Init(CCO);
    }

    public ICredentials GetDedicatedUserCredentials()
    {
      string docTypeName = CCO.Request.Headers["SP-DocTypeName"];
      if (string.IsNullOrEmpty(docTypeName))
      {
        throw new System.ArgumentException("SP-DocTypeName");
      }
      NetworkCredential creds = null;

      // Permission is checked through the regular item get before the table is read directly.
      if (!CheckPermissions(docTypeName))
      {
        throw new System.Exception("User does not have permissions to get SPDocumentLibraryDefinition item.");
      }

      string sql = string.Format(System.Globalization.CultureInfo.InvariantCulture,
          "SELECT [SP_USER], [SP_PASSWORD], [SP_DOMAIN] FROM {0} WHERE [DOC_TYPE_NAME]=@typeNameParam",
          CCO.DB.InnDatabase.GetTableName("SPDocumentLibraryDefinition"));

      InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
      parameters.Add("typeNameParam", InnovatorDataType.string_, docTypeName);
      InnovatorDataSet dataSet = CCO.DB.InnDatabase.ExecuteSelectCommand(sql, parameters);
      // Zero matching rows throws here as well, not only duplicates.
      if (dataSet.RowsNumber != 1)
        throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "DataType has more than one definitions with the same name");
      dataSet.MoveFirst();
      creds = new NetworkCredential();
      creds.UserName = Conversions.ToString(dataSet["sp_user"]);
      creds.Password = Conversions.ToString(dataSet["sp_password"]);
      creds.Domain = Conversions.ToString(dataSet["sp_domain"]);

      return creds;
    }

    private bool CheckPermissions(string docTypeName)
    {
      XmlDocument docRequest = XML.CreateNewXMLDocument();
      XmlDocument docResponse = XML.CreateNewXMLDocument();


      docRequest.LoadXml("<Item type='SPDocumentLibraryDefinition' action='get' />");
      XML.SetItemProperty(docRequest.DocumentElement, "doc_type_name", docTypeName);

      CCO.GetItem.GetItemInternal(docRequest, docResponse);
      // A fault in the get response is rethrown as InnovatorServerException.
      if (XML.HasAnyFault(docResponse))
      {
        throw new InnovatorServerException(docResponse);
      }

      XmlElement strPaceItm = CCO.XML.GetNotNullResponseItem(docResponse);
      string sId = strPaceItm.GetAttribute("id");
      string sTypeId = strPaceItm.GetAttribute("typeId");

      // The returned item's own type id drives the can_get check on that single item id.
      ItemTypeInfo typInfRead = CCO.Cache.GetItemTypeFromCache(CriteriaType._ById, sTypeId);
      CCO.Permissions.CheckPermissions(typInfRead, new string[] { sId }, PermissionType.can_get);

      // Returns true whenever the calls above return without throwing.
      return true;
    }
  }
}
