// The client proxy of the document library's Lists service ({site}/_vti_bin/Lists.asmx), in the
// style of a generated SOAP proxy: the operations that SPSite and SPDocumentLibrary call.

namespace Aras.WebServices.Sharepoint {
    
    /// <remarks/>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="ListsSoap", Namespace="http://schemas.microsoft.com/sharepoint/soap/")]
    public partial class Lists : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        /// <summary>
        /// siteUrl is the site's address; the service answers under it at _vti_bin/Lists.asmx.
        /// </summary>
        public Lists(string siteUrl) {
            this.Url = siteUrl + "/_vti_bin/Lists.asmx";
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListCollection", RequestNamespace="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace="http://schemas.microsoft.com/sharepoint/soap/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Xml.XmlNode GetListCollection() {
            // Invoke sends a SOAP request with no parameters, wrapped in a GetListCollection
            // element of the schemas namespace as the attribute above sets.
            object[] results = this.Invoke("GetListCollection", new object[0]);
            // Invoke returns the reply's values in order, and this reply carries one XML node, so
            // element 0 is cast and passed on unparsed; a fault from the service comes out of
            // Invoke as an exception instead.
            return ((System.Xml.XmlNode)(results[0]));
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetList", RequestNamespace="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace="http://schemas.microsoft.com/sharepoint/soap/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Xml.XmlNode GetList(string listName) {
            // listName is the only child of the wrapped GetList request.
            object[] results = this.Invoke("GetList", new object[] {
                        listName});
            // The list's description comes back as one raw node for the caller to read.
            return ((System.Xml.XmlNode)(results[0]));
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetListItems", RequestNamespace="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace="http://schemas.microsoft.com/sharepoint/soap/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Xml.XmlNode GetListItems(string listName, string viewName, System.Xml.XmlNode query, System.Xml.XmlNode viewFields, string rowLimit, System.Xml.XmlNode queryOptions, string webID) {
            // The values must stay in the order of the method's parameters, since Invoke matches
            // them to those names when writing the body; the three XmlNode arguments are written
            // into the request as XML.
            object[] results = this.Invoke("GetListItems", new object[] {
                        listName,
                        viewName,
                        query,
                        viewFields,
                        rowLimit,
                        queryOptions,
                        webID});
            // The matching rows arrive as one XML node, left for the caller to walk.
            return ((System.Xml.XmlNode)(results[0]));
        }
    }
}
