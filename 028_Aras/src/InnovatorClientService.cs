using System.Diagnostics;
using System.Web.Services;
using System.ComponentModel;
using System.Web.Services.Protocols;
using System;
using System.Xml.Serialization;
using Aras.Net;
using System.Net;

[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Web.Services.WebServiceBindingAttribute(Name="InnovatorClientServiceSoap", Namespace="http://www.aras.com/Notifications")]
public class InnovatorClientService : System.Web.Services.Protocols.SoapHttpClientProtocol {

    private System.Threading.SendOrPostCallback StoreToVersionFileOperationCompleted;

    protected override System.Net.WebRequest GetWebRequest(Uri uri)
    {
        System.Net.HttpWebRequest webRequest = (HttpWebRequest)base.GetWebRequest(uri);
        webRequest.UserAgent = "InnovatorClientService proxy";

        ICookieContainerProvider cookieContainerProvider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider();
        webRequest = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(webRequest, cookieContainerProvider);

        return webRequest;
    }

    public InnovatorClientService(Uri baseUri) {
        this.Url = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}/scripts/innovatorclient.asmx", baseUri.ToString());
    }

    public event StoreToVersionFileCompletedEventHandler StoreToVersionFileCompleted;
    
    [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.aras.com/Notifications/StoreToVersionFile", RequestNamespace="http://www.aras.com/Notifications", ResponseNamespace="http://www.aras.com/Notifications", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
    public void StoreToVersionFile(Aras.Client.Service.UpdateInfo updateInfo, string serverVersion) {
        this.Invoke("StoreToVersionFile", new object[] {
                    updateInfo,
                    serverVersion});
    }
    
    public System.IAsyncResult BeginStoreToVersionFile(Aras.Client.Service.UpdateInfo updateInfo, string serverVersion, System.AsyncCallback callback, object asyncState) {
        return this.BeginInvoke("StoreToVersionFile", new object[] {
                    updateInfo,
                    serverVersion}, callback, asyncState);
    }
    
    public void EndStoreToVersionFile(System.IAsyncResult asyncResult) {
        this.EndInvoke(asyncResult);
    }
    
    public void StoreToVersionFileAsync(Aras.Client.Service.UpdateInfo updateInfo, string serverVersion) {
        this.StoreToVersionFileAsync(updateInfo, serverVersion, null);
    }
    
    public void StoreToVersionFileAsync(Aras.Client.Service.UpdateInfo updateInfo, string serverVersion, object userState) {
        if ((this.StoreToVersionFileOperationCompleted == null)) {
            this.StoreToVersionFileOperationCompleted = new System.Threading.SendOrPostCallback(this.OnStoreToVersionFileOperationCompleted);
        }
        this.InvokeAsync("StoreToVersionFile", new object[] {
                    updateInfo,
                    serverVersion}, this.StoreToVersionFileOperationCompleted, userState);
    }
    
    private void OnStoreToVersionFileOperationCompleted(object arg) {
        if ((this.StoreToVersionFileCompleted != null)) {
            System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
            this.StoreToVersionFileCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
        }
    }
    
    public void CancelAsync(object userState) {
        base.CancelAsync(userState);
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
public delegate void StoreToVersionFileCompletedEventHandler(object sender, System.ComponentModel.AsyncCompletedEventArgs e);
