/*
 * Carries a server error that is turned into a SOAP fault. The error is either a fault code, a
 * fault string and optional detail object, or a ready-made fault document supplied by plugin code.
 * ToSoapFault writes one of the two forms into a response document, and GetObjectData adds the
 * code, string and detail to serialization.
 */
using System;
using System.Runtime.Serialization;
using System.Security;
using System.Xml;

// ReSharper disable CheckNamespace
namespace Aras.Server.Core
// ReSharper restore CheckNamespace
{
    [Serializable]
    public partial class InnovatorServerException : Exception
    {
        XmlQualifiedName _faultcode;
        readonly string _faultstring;
        readonly IExceptionDetail _failedDetails;
        /// <summary>
        /// When set, this copy takes precedence over the code, string and details in ToSoapFault.
        /// </summary>
        readonly XmlDocument _externalFaultDom;
        
        // ReSharper disable SuggestBaseTypeForParameter
        internal InnovatorServerException(XmlQualifiedName faultCode, string faultString) : this(faultCode, faultString, null, null){}
        
        // ReSharper restore SuggestBaseTypeForParameter
        /// <summary>
        /// Correct way of throwing Exception from plugins.
        /// </summary>
        /// <param name="faultDom">Contains soap:Body > soap: Fault element</param>
        /// <example>
        /// CallContext context = PluginExecutionContext.CreateCallContextFromCurrentThread();
        /// System.Diagnostics.StackTrace stackTrace = new System.Diagnostics.StackTrace(true);
        /// string message = String.Format(@"//File:{0} //Method:{1}(){2} - {3}",
        /// stackTrace.GetFrame(1).GetFileName(),
        /// stackTrace.GetFrame(1).GetMethod(),
        /// stackTrace.GetFrame(1).GetFileLineNumber(),
        /// errorMessage);
        /// context.ErrorLookup.Lookup(messageLabel);
        /// 
        /// XmlDocument xmlDom = new XmlDocument();
        /// xmlDom.LoadXml(@"
        /// &lt;?xml version='1.0' encoding='UTF-8'?&gt;
        /// &lt;SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/' xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' xmlns:xsd='http://www.w3.org/2001/XMLSchema'&gt;
        /// &lt;SOAP-ENV:Body&gt;
        /// &lt;SOAP-ENV:Fault&gt;
        /// &lt;faultcode xsi:type=''xsd:string'&gt;SOAP-ENV:Server.UserMessage&lt;/faultcode&gt;
        /// &lt;faultstring xsi:type=''xsd:string'&gt;message&lt;/faultstring&gt;
        /// &lt;detail/&gt;
        /// &lt;/SOAP-ENV:Fault&gt;
        /// &lt;/SOAP-ENV:Body&gt;
        /// &lt;/SOAP-ENV:Envelope&gt;");
        /// throw new InnovatorServerException(xmlDom);
        /// </example>
        public InnovatorServerException(XmlNode faultDom)
        {
            if (faultDom == null)
                throw new ArgumentNullException("faultDom");

            // The node's outer XML is reparsed into a new document, so later changes to the
            // caller's node do not alter the stored fault.
            _externalFaultDom = XML.CreateNewXMLDocument();
            _externalFaultDom.LoadXml(faultDom.OuterXml);
        }

        /// <summary>
        /// No inner exception is recorded here; the four-argument constructor below is used with
        /// null.
        /// </summary>
        internal InnovatorServerException(XmlQualifiedName faultCode, string faultMessage, IExceptionDetail failedDetails) : this(faultCode, faultMessage, failedDetails, null){}
        
        /// <summary>
        /// Deprecated
        /// </summary>
        /// <param name="faultCode"></param>
        /// <param name="faultMessage"></param>
        /// <param name="failedDetails"></param>
        /// <param name="innerException"></param>
        internal InnovatorServerException(XmlQualifiedName faultCode, string faultMessage,IExceptionDetail failedDetails, Exception innerException) : base(faultMessage, innerException)
        {
            _faultcode = faultCode;
            _faultstring = faultMessage;
            _failedDetails = failedDetails;
        }

        public InnovatorServerException() { }

        protected InnovatorServerException(SerializationInfo info, StreamingContext context) : base(info, context){}
        
        protected InnovatorServerException(XmlQualifiedName faultCode, string faultMessage, Exception innerException) : this(faultCode, faultMessage, null, innerException) {}
        
        public InnovatorServerException(string message, Exception innerException) : base(message, innerException) {}

        public InnovatorServerException(string message) : base(message) { }

        /// <summary>
        /// Returns only the explicitly given fault string, which is null for exceptions built from
        /// a plain message.
        /// </summary>
        protected virtual string FaultString
        {
            get { return _faultstring; }
        }

        [SecurityCritical]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            // Each value is added only when present. The detail is stored under the name the
            // detail object reports for itself.
            if(_faultcode != null)
            {
                info.AddValue("faultcode:name", _faultcode.Name);
                info.AddValue("faultcode:namespace", _faultcode.Namespace);
            }
            if(_faultstring != null) info.AddValue("faultstring", _faultstring);
            if(_failedDetails != null) info.AddValue(_failedDetails.GetNameOfDetail, _failedDetails);
        }


        /// <summary>
        /// Deprecated. Shoud be done by externalFaultDom in constructor.
        /// </summary>
        /// <param name="faultDom"></param>
        public virtual void ToSoapFault(XmlDocument faultDom)
        {
            if (faultDom == null)
                throw new ArgumentNullException("faultDom");
            // A stored fault document replaces the whole content of faultDom, with no defaults
            // applied.
            if (_externalFaultDom != null)
            {
                faultDom.LoadXml(_externalFaultDom.OuterXml);
                return;
            }
            // The defaults are the general server fault code and the exception's Message. This
            // covers every constructor that took only a message.
            var xmlFaultCode = _faultcode ?? FaultCodes.Aras_GeneralServerFault;
            var xmlFaultString = _faultstring ?? Message;
            XML.SetErrorMessage(faultDom, xmlFaultCode, xmlFaultString, null, this);

            var detail = faultDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Fault' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/detail");
            // The detail element is located by local names in the SOAP envelope namespace or in no
            // namespace, and receives the detail object's own XML.
            if (_failedDetails != null) detail.AppendChild((XmlNode)_failedDetails.ToXmlElement(faultDom));
        }
    }
}
