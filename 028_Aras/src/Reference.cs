using System.Diagnostics;
using System.Web.Services;
using System.ComponentModel;
using System.Web.Services.Protocols;
using System;
using System.Xml.Serialization;


[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
[System.Web.Services.WebServiceBindingAttribute(Name="UpdateCheckServiceSoap", Namespace="http://www.aras.com/Notifications")]
public class UpdateCheckService : System.Web.Services.Protocols.SoapHttpClientProtocol {
    
    private System.Threading.SendOrPostCallback SecureGetUpdateInfoOperationCompleted;
    
    // Read before a first proxy exists: under Mono, making one switches the settings to the web's.
    private static readonly string configuredUrl;
    static UpdateCheckService() { configuredUrl = System.Configuration.ConfigurationManager.AppSettings["UpdateCheckService"]; }

    public UpdateCheckService(string userAgent) {
        this.Url = configuredUrl;
        this.UserAgent = userAgent;
    }
    
    public event UpdateIntercommunicationLayer.GetUpdateInfoCompletedEventHandler SecureGetUpdateInfoCompleted;
    
    [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.aras.com/Notifications/SecureGetUpdateInfo", RequestNamespace="http://www.aras.com/Notifications", ResponseNamespace="http://www.aras.com/Notifications", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
    public Aras.Client.Service.UpdateInfo SecureGetUpdateInfo(string info, string key, string iv) {
        object[] results = this.Invoke("SecureGetUpdateInfo", new object[] {
                    info,
                    key,
                    iv});
        return ((Aras.Client.Service.UpdateInfo)(results[0]));
    }

    public System.IAsyncResult BeginSecureGetUpdateInfo(string info, string key, string iv, System.AsyncCallback callback, object asyncState) {
        return this.BeginInvoke("SecureGetUpdateInfo", new object[] {
                    info,
                    key,
                    iv}, callback, asyncState);
    }

    public Aras.Client.Service.UpdateInfo EndSecureGetUpdateInfo(System.IAsyncResult asyncResult) {
        object[] results = this.EndInvoke(asyncResult);
        return ((Aras.Client.Service.UpdateInfo)(results[0]));
    }

    public void SecureGetUpdateInfoAsync(string info, string key, string iv) {
        this.SecureGetUpdateInfoAsync(info, key, iv, null);
    }

    public void SecureGetUpdateInfoAsync(string info, string key, string iv, object userState) {
        if ((this.SecureGetUpdateInfoOperationCompleted == null)) {
            this.SecureGetUpdateInfoOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSecureGetUpdateInfoOperationCompleted);
        }
        this.InvokeAsync("SecureGetUpdateInfo", new object[] {
                    info,
                    key,
                    iv}, this.SecureGetUpdateInfoOperationCompleted, userState);
    }

    private void OnSecureGetUpdateInfoOperationCompleted(object arg) {
        if ((this.SecureGetUpdateInfoCompleted != null)) {
            System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
            this.SecureGetUpdateInfoCompleted(this, new GetUpdateInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
        }
    }
    
    public void CancelAsync(object userState) {
        base.CancelAsync(userState);
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
[System.Diagnostics.DebuggerStepThroughAttribute()]
[System.ComponentModel.DesignerCategoryAttribute("code")]
public class GetUpdateInfoCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
    private object[] results;
    
    internal GetUpdateInfoCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
            base(exception, cancelled, userState) {
        this.results = results;
    }
    
    public Aras.Client.Service.UpdateInfo Result {
        get {
            this.RaiseExceptionIfNecessary();
            return ((Aras.Client.Service.UpdateInfo)(this.results[0]));
        }
    }
}
