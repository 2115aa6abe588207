/*
 * Answers the main client window's startup request with a bundle of results chosen by bit flags.
 * Main reads query_type from the request and parses it into QueryTypes. For each set flag it runs
 * one query: an item get, a permission or tree helper, or a boolean check. Each result document is
 * wrapped in a named element under the SOAP Result element of outDom. Results are appended in the
 * order of the if blocks, not the order given in the request. CreateAndLoadXmlDocument and
 * AppendElementToResultDocument carry the parsing and wrapping shared by the blocks.
 */
using System;
using System.Xml;

namespace Aras.Server.Core{
  internal class GetArasMainWindowInfo : CCProxy, IInternalMethod{
    /// <summary>
    /// There are eleven single-bit flags; All, 0x7FF, is every one of them set.
    /// </summary>
    [Flags]
    private enum QueryTypes : int{
      GetIdentityList = 0x01,
      GetUser = 0x02,
      GetLanguage = 0x04,
      GetMainTreeItems = 0x08,
      GetAction = 0x10,
      GetReport = 0x20,
      GetSelectStartPage = 0x40,
      GetRunStartPage = 0x80,
      IsFeatureTreeExpired = 0x100,
      GetCheckUpdateInfo = 0x200,
      IsSSVCLicenseOk = 0x400,
      All = 0x7FF
    }

    internal GetArasMainWindowInfo(CallContext callContext):base(callContext){	
    }

    public void Main (XmlDocument inDom, XmlDocument outDom, object eventData){
      string queryTypeValue = null;
      try{
        // The path needs query_type as a child of an element exactly four levels below the
        // document root. Any failure, including a missing node whose InnerText is read on null,
        // becomes the ArgumentException.
        queryTypeValue = inDom.DocumentElement.SelectSingleNode("/*/*/*/*/query_type").InnerText;
      } catch(Exception){
        throw new ArgumentException("Argument 'query_type' should be specified");
      }

      // Parsing ignores case and accepts names or numbers. "GetUser, GetLanguage" and "6" both set
      // 0x02|0x04, and an unknown name throws. Numeric bits above 0x400 parse without error but
      // match no block.
      var queryTypes = (QueryTypes)Enum.Parse(typeof(QueryTypes), queryTypeValue, true);
      // The Result element is searched under Envelope/Body in the SOAP envelope namespace or no
      // namespace. If it is missing, appending a result fails.
      XmlElement resultItemsElement = (XmlElement)outDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");

      // Each block tests its own bit, so any combination runs independently, and a value with no
      // known bit adds nothing.
      if ((queryTypes & QueryTypes.GetIdentityList) == QueryTypes.GetIdentityList){
        XmlDocument xmlIdentityListDocument = Net.WindowsAuthenticationHelper.CreateXmlDocument();
        Permissions.GetIdentityList(null, xmlIdentityListDocument);
        AppendElementToResultDocument("GetIdentityListResult", xmlIdentityListDocument, outDom, resultItemsElement);
      }

      if ((queryTypes & QueryTypes.GetUser) == QueryTypes.GetUser){
        // The current user's id from the call variables becomes the id attribute. The nested Alias
        // request brings back related identities with name, is_alias and keyed_name.
        var strUserDom = "<Item type='User' action='get' select='first_name,last_name,login_name,logon_enabled,starting_page,working_directory,keyed_name,default_vault' id='" + this.CCO.Variables.GetUserID() + "'>\r\n" +
"<Relationships>\r\n" +
"<Item type='Alias' action='get' select='related_id(name,is_alias,keyed_name)' />\r\n" +
"</Relationships>\r\n" +
"</Item>";

        XmlDocument userDom = CreateAndLoadXmlDocument(strUserDom);
        XmlDocument xmlResultDocument = this.CCO.GetItem.GetItemInternal(userDom);
        AppendElementToResultDocument("GetUserResult", xmlResultDocument, outDom, resultItemsElement);
      }

      if ((queryTypes & QueryTypes.GetLanguage) == QueryTypes.GetLanguage){
        var strLanguageListDom = "<Item type='Language' action='get' select='code,name,suffix,collation,direction,modified_on'/>";
        XmlDocument languageListDom = CreateAndLoadXmlDocument(strLanguageListDom);
        XmlDocument xmlResultDocument = this.CCO.GetItem.GetItemInternal(languageListDom);
        AppendElementToResultDocument("GetLanguageResult", xmlResultDocument, outDom, resultItemsElement);
      }

      if ((queryTypes & QueryTypes.GetMainTreeItems) == QueryTypes.GetMainTreeItems){
        XmlDocument xmlResultDocument = Net.WindowsAuthenticationHelper.CreateXmlDocument();
        this.CCO.GetItemGrid.GetMainTreeItems(xmlResultDocument);
        AppendElementToResultDocument("GetMainTreeItemsResult", xmlResultDocument, outDom, resultItemsElement);
      }

      if ((queryTypes & QueryTypes.GetAction) == QueryTypes.GetAction){
        XmlDocument xmlResultDocument;
        // Only Action items of type generic are returned, with name and label; the Report query
        // below follows the same pattern.
        var strActionListDom = "<Item type='Action' action='get' select='name,label'><type>generic</type></Item>";
        XmlDocument actionListDom = CreateAndLoadXmlDocument(strActionListDom);
        xmlResultDocument = this.CCO.GetItem.GetItemInternal(actionListDom);
        AppendElementToResultDocument("GetActionResult", xmlResultDocument, outDom, resultItemsElement);
      }

      if ((queryTypes & QueryTypes.GetReport) == QueryTypes.GetReport){
        XmlDocument xmlResultDocument;
        var strReportListDom = "<Item type='Report' action='get' select='name,label'><type>generic</type></Item>";
        XmlDocument reportListDom = CreateAndLoadXmlDocument(strReportListDom);
        xmlResultDocument = this.CCO.GetItem.GetItemInternal(reportListDom);
        AppendElementToResultDocument("GetReportResult", xmlResultDocument, outDom, resultItemsElement);
      }
      
      if ((queryTypes & QueryTypes.GetSelectStartPage) == QueryTypes.GetSelectStartPage){
        XmlDocument xmlResultDocument;
        // The start-page queries fetch a Method by name with its code, and related items are not
        // expanded.
        var strSelectStartPageDom = "<Item type='Method' action='get' related_expand='0' select='name,method_type,method_code'><name>selectStartPage</name></Item>";
        XmlDocument selectStartPageDom = CreateAndLoadXmlDocument(strSelectStartPageDom);
        xmlResultDocument = this.CCO.GetItem.GetItemInternal(selectStartPageDom);
        AppendElementToResultDocument("GetSelectStartPageResult", xmlResultDocument, outDom, resultItemsElement);
      }

      if ((queryTypes & QueryTypes.GetRunStartPage) == QueryTypes.GetRunStartPage){
        XmlDocument xmlResultDocument;
        var strRunStartPageDom = "<Item type='Method' action='get' related_expand='0' select='name,method_type,method_code'><name>runStartPage</name></Item>";
        XmlDocument runStartPageDom = CreateAndLoadXmlDocument(strRunStartPageDom);
        xmlResultDocument = this.CCO.GetItem.GetItemInternal(runStartPageDom);
        AppendElementToResultDocument("GetRunStartPageResult", xmlResultDocument, outDom, resultItemsElement);
      }

      // The non-short-circuit & means the root/admin identity check runs on every request. The
      // expiry check itself runs only when the flag is set and the user holds such an identity;
      // otherwise no element is added.
      if (((queryTypes & QueryTypes.IsFeatureTreeExpired) == QueryTypes.IsFeatureTreeExpired) & Permissions.UserHasRootOrAdminIdentityInternal()){
        var isFeatureTreeExpired = new IsFeatureTreeExpired(this.CCO);
        bool isExpired = isFeatureTreeExpired.IsExpired();
        // bool.ToString yields "True" or "False", so the wrapped document is <Result>True</Result>
        // or <Result>False</Result>.
        XmlDocument xmlResultDocument = CreateAndLoadXmlDocument("<Result>" + isExpired.ToString() + "</Result>");
        AppendElementToResultDocument("IsFeatureTreeExpiredResult", xmlResultDocument, outDom, resultItemsElement);
      }

      if ((queryTypes & QueryTypes.GetCheckUpdateInfo) == QueryTypes.GetCheckUpdateInfo){
        XmlDocument xmlResultDocument = Net.WindowsAuthenticationHelper.CreateXmlDocument();
        this.CCO.Permissions.GetCheckUpdateInfo(xmlResultDocument);
        AppendElementToResultDocument("GetCheckUpdateInfoResult", xmlResultDocument, outDom, resultItemsElement);
      }

      if ((queryTypes & QueryTypes.IsSSVCLicenseOk) == QueryTypes.IsSSVCLicenseOk){
        // The license check is keyed by the current database name. Its element is named
        // IsSSVCLicenseOk, without the Result suffix the other elements use.
        bool isLicenseOk = Server.SSVC.SSVCManager.IsLicenseOk(this.CCO.DB.DatabaseName);
        XmlDocument xmlResultDocument = CreateAndLoadXmlDocument("<Result>" + isLicenseOk.ToString() + "</Result>");
        AppendElementToResultDocument("IsSSVCLicenseOk", xmlResultDocument, outDom, resultItemsElement);
      }
    }

    private static XmlDocument CreateAndLoadXmlDocument(string inDom){
      XmlDocument document = null;
      document = Net.WindowsAuthenticationHelper.CreateXmlDocument();
      document.LoadXml(inDom);
      return document;
    }

    /// <summary>
    /// The whole source document, including its root element, is copied as markup text into a new
    /// element created in the output document. For example, &lt;Result&gt;True&lt;/Result&gt;
    /// becomes
    /// &lt;IsFeatureTreeExpiredResult&gt;&lt;Result&gt;True&lt;/Result&gt;&lt;/IsFeatureTreeExpiredResult&gt;.
    /// </summary>
    private static void AppendElementToResultDocument(string resultElementName, XmlDocument outDomXmlWithOneResult, XmlDocument resultDocument, XmlElement resultItemsElement){
      XmlElement resultElement = resultDocument.CreateElement(resultElementName);
      resultElement.InnerXml = outDomXmlWithOneResult.InnerXml;
      resultItemsElement.AppendChild(resultElement);
    }
  }
}
