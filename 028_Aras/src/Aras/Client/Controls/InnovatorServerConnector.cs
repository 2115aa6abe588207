/*
 * Talks to the server through an IServerConnection to save and read back the client's version
 * file. StoreToVersionFile serializes an UpdateInfo to XML, sends it with the StoreVersionFile
 * action and turns a SOAP Fault in the reply into a SoapException. LoadVersionFile sends the
 * LoadVersionFile action and returns the Result element from the reply body. The Begin/End pair
 * runs LoadVersionFile through a delegate and hands a LoadVersionFileAsyncState to the caller's
 * callback, which must pass it back to EndLoadVersionFile. Connection has to be set beforehand;
 * without it StoreToVersionFile does nothing.
 */
using System;
using System.Xml;
using Aras.IOM;
using Aras.Client.Controls.Experimental;
using System.Xml.Serialization;
using System.IO;
using System.Web.Services.Protocols;
using Aras.Diagnostics;
using Aras.Net;
using System.Web.Services;
using Aras.Client.Service;

namespace Aras.Client.Controls
{
    internal class InnovatorServerConnector : IInnovatorServerConnector
    {
        private string key = String.Empty;
        private string info = String.Empty;
        private string iv = String.Empty;
        /// <summary>
        /// Holds 0.0 until a caller sets InnovatorCoreVersion.
        /// </summary>
        private Version version = new Version();

        public IServerConnection Connection { get; set; }

        public InnovatorServerConnector()
        {
        }

        public void StoreToVersionFile(UpdateInfo update_info)
        {
            // A missing connection or update is not an error: the method returns without
            // contacting the server.
            if (Connection == null || update_info == null) return;
            ArasXmlDocument doc = new ArasXmlDocument();
            ArasXmlDocument res = new ArasXmlDocument();
            String action = "StoreVersionFile";
            XmlSerializer format = new XmlSerializer(typeof(UpdateInfo));
            // serializing the update info
            using (MemoryStream m = new MemoryStream())
            {
                format.Serialize(m, update_info);
                // Serialize leaves the stream at its end, so it is rewound before Load reads it
                // back.
                m.Seek(0, SeekOrigin.Begin);
                XmlDocument update_info_xml = WindowsAuthenticationHelper.CreateXmlDocument();
                update_info_xml.Load(m);
                // Only the root element's markup is copied, which leaves out the XML declaration
                // the serializer writes.
                doc.LoadXml(update_info_xml.DocumentElement.OuterXml);
            }
            Connection.CallAction(action, doc, res);
            // The path matches Envelope, Body and Fault whether they carry the SOAP 1.1 envelope
            // namespace or no namespace, and the fault's whole text becomes the exception message.
            global::MSXML2.IXMLDOMNode fault = res.SelectSingleNode("*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Fault' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]");
            if (fault != null)
                throw new SoapException(fault.InnerText, SoapException.ServerFaultCode);
        }

        public XmlElement LoadVersionFile()
        {
            string action = "LoadVersionFile";
            ArasXmlDocument doc = new ArasXmlDocument();
            ArasXmlDocument res = new ArasXmlDocument();
            doc.LoadXml(@"<Item/>");
            Connection.CallAction(action, doc, res);

            XmlDocument res_doc = WindowsAuthenticationHelper.CreateXmlDocument();
            res_doc.LoadXml(res.OuterXml);
            // The Result step has no namespace test, so it matches only an unqualified Result
            // element. When none is found, the cast yields null; a Fault reply is not checked for
            // here.
            XmlElement body = res_doc.SelectSingleNode(string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}/Result", "*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]")) as XmlElement;
            return body;
        }

        public delegate XmlElement LoadVersionFileHandler();
        public void BeginLoadVersionFile(AsyncCallback callback, object state)
        {
            LoadVersionFileHandler mi = new LoadVersionFileHandler(LoadVersionFile);
            LoadVersionFileAsyncState st = new LoadVersionFileAsyncState(callback, state);
            st.Handler = mi;
            mi.BeginInvoke(new AsyncCallback(CompleteLoadVersionFile), st);
        }
        
        private void CompleteLoadVersionFile(IAsyncResult ar)
        {
            // Casting to the base type lets this callback serve any state derived from
            // AsyncStateBase.
            AsyncStateBase st = ar.AsyncState as AsyncStateBase;
            st.Result = ar;
            st.Callback(st);
         }

        public XmlElement EndLoadVersionFile(IAsyncResult ar)
        {
            LoadVersionFileAsyncState st = ar as LoadVersionFileAsyncState;
            return st.Handler.EndInvoke(st.Result);
        }

		public string Key
		{
			get { return key; }
			set { key = value; }
		}

		public string IV
		{
			get { return iv; }
			set { iv = value;}
        }

		public string Info
		{
			get { return info; }
			set { info = value; }
		}

		public Version InnovatorCoreVersion
		{
			get { return version; }
			set { version = value;}
		}
    }
}
