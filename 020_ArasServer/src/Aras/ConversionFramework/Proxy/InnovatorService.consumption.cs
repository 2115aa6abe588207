namespace Aras.ConversionFramework.Proxy {
    using Aras.ConversionFramework.Converter;
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System;
    using System.Web.Services.Protocols;
    using System.ComponentModel;
    using System.Web.Services;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="ConversionServiceSoap", Namespace="http://www.aras.com/Conversion")]
    public class ConversionService : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        private System.Threading.SendOrPostCallback ConvertOperationCompleted;

        private string dbName;

        private string userName;

        private string password;

        /// <remarks/>
        public ConversionService(string url, string dbName, string userName, string password)
        {
            this.Url = url;
            this.dbName = dbName;
            this.userName = userName;
            this.password = password;
        }

        protected override System.Net.WebRequest GetWebRequest(Uri uri)
        {
            var request = base.GetWebRequest(uri);
            request.Headers.Add("DB", dbName);
            request.Headers.Add("AUTHUSER", userName);
            request.Headers.Add("AUTHPASSWORD", password);

            return request;
        }


        /// <remarks/>
        public event ConvertCompletedEventHandler ConvertCompleted;
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.aras.com/Conversion/Convert", RequestNamespace="http://www.aras.com/Conversion", ResponseNamespace="http://www.aras.com/Conversion", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public FileConversionResult[] Convert(string taskAML) {
            object[] results = this.Invoke("Convert", new object[] {
                        taskAML});
            return ((FileConversionResult[])(results[0]));
        }
        
        /// <remarks/>
        public System.IAsyncResult BeginConvert(string taskAML, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("Convert", new object[] {
                        taskAML}, callback, asyncState);
        }
        
        /// <remarks/>
        public FileConversionResult[] EndConvert(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((FileConversionResult[])(results[0]));
        }
        
        /// <remarks/>
        public void ConvertAsync(string taskAML) {
            this.ConvertAsync(taskAML, null);
        }
        
        /// <remarks/>
        public void ConvertAsync(string taskAML, object userState) {
            if ((this.ConvertOperationCompleted == null)) {
                this.ConvertOperationCompleted = new System.Threading.SendOrPostCallback(this.OnConvertOperationCompleted);
            }
            this.InvokeAsync("Convert", new object[] {
                        taskAML}, this.ConvertOperationCompleted, userState);
        }
        
        private void OnConvertOperationCompleted(object arg) {
            if ((this.ConvertCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ConvertCompleted(this, new ConvertCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        public new void CancelAsync(object userState) {
            base.CancelAsync(userState);
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class ConvertCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal ConvertCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        /// <remarks/>
        public FileConversionResult[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((FileConversionResult[])(this.results[0]));
            }
        }
    }
}
