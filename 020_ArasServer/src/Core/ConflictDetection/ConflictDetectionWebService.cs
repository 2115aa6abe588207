/*
 * Exposes conflict detection as a session-enabled web method, callable through SOAP or as a script
 * service over GET.
 */
namespace Aras.Server.Core.ConflictDetection
{
    using System.Collections.Generic;
    using System.Web;
    using System.Web.Script.Services;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using Aras.IOM;
    using Aras.IOME.ConflictDetection;
    using System.Xml;

    [ScriptService]
    [WebService]
    public class ConflictDetectionWebService : WebService
    {
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
        [ScriptMethod(UseHttpGet = true)]
        [SoapDocumentMethod(Action = "http://www.vendor.example/CheckForConflicts", RequestNamespace = "http://www.vendor.example/", ResponseNamespace = "http://www.vendor.example/")]
        [WebMethod(EnableSession = true)]
        public List<ConflictDetectionResult> CheckForConflicts(XmlElement configurationElement, List<ServiceConflictDetectionRule> rules)
        {
            // Only the configuration element is checked for null; rules are passed on as received.
            if (configurationElement == null)
                throw new System.ArgumentNullException("configurationElement");

            // The call context lives for this request only and is disposed after the response is
            // built. InitCurrent makes it the context that InnovatorServerContext.Current.CCO
            // returns, which ConflictDetectionLocalService reads.
            using (var cco = new CallContext(HttpContext.Current))
            {
                InnovatorServerContext.InitCurrent(cco);
                var controller = new ConflictDetectionServiceRequestController(cco, configurationElement, rules);
                var response = controller.ProcessRequest();
                // GetResponse(null) must return a List<ConflictDetectionResult>, or the cast
                // throws InvalidCastException.
                var result = (List<ConflictDetectionResult>)response.GetResponse(null);
                return result;
            }
        }
    }
}
