/*
 * Posts AML to the Innovator server over HTTP, either blocking for the reply or through a chain of
 * asynchronous callbacks. The asynchronous path runs SendAsyncRequest, then
 * EndRequestStreamCallback to write the body, then ResponseCallback to parse the reply.
 * AsyncRequestState carries the request, body bytes, caller data and result callback between those
 * steps. Any failure on that path becomes a SOAP fault from MakeFault, handed to the callback
 * inside an AsyncResponseState. The blocking path lets exceptions reach the caller instead.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;

using Aras.Net;

// 025's provider (Aras.Server.FileExchange.DorteRo.dll) builds on these helpers and the DorteRo types.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Aras.Server.FileExchange.DorteRo")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Aras.Server.Vault")]

namespace Aras.Server {
	/// <summary>
	/// Result handed to a ResponseCallback. Data is the caller object given to SendAsyncRequest,
	/// Doc is the parsed reply or a fault, and Xml is the request text. The two-argument
	/// constructor leaves Xml empty.
	/// </summary>
	internal class AsyncResponseState {
		internal object Data {
			get;
			private set;
		}

		internal XmlDocument Doc {
			get;
			private set;
		}

		internal string Xml {
			get;
			private set;
		}

		internal AsyncResponseState(object data, XmlDocument doc) {
			Data = data;
			Doc = doc;
			Xml = string.Empty;
		}

		internal AsyncResponseState(object data, XmlDocument doc, string xml) : this(data, doc) {
			Xml = xml;
		}
	}

	/// <summary>
	/// SOAPAction stays settable so one header object can be reused for another action, as a logoff
	/// does. The credentials are fixed at construction.
	/// </summary>
	internal class HttpHeaderData {
		internal string SOAPAction {
			get;
			set;
		}

		internal string User {
			get;
			private set;
		}

		internal string Password {
			get;
			private set;
		}

		internal string Database {
			get;
			private set;
		}

		internal HttpHeaderData(string soapAction, string user, string password, string database) {
			SOAPAction = soapAction;
			User = user;
			Password = password;
			Database = database;
		}
	}

	internal class RequestHelper {

		internal const string HeaderDatabase = "DATABASE";
		internal const string HeaderUser = "AUTHUSER";
		internal const string HeaderPassword = "AUTHPASSWORD";
		internal const string HeaderSoapAction = "SOAPAction";

		private RequestHelper() {
		}

		/// <summary>
		/// Prepends an XML declaration when it is missing, POSTs the UTF-8 bytes, and starts
		/// getting the request stream. It returns at once, before anything is written. A custom
		/// callback replaces EndRequestStreamCallback and then has to write the body itself. The
		/// return value is whichever callback was used.
		/// </summary>
		internal static AsyncCallback SendAsyncRequest(Uri url, string aml, ICookieContainerProvider ccProvider, ResponseCallback responseCallback, SetHttpHeadersCallback shcallback, object data, int timeout = 0, AsyncCallback callback = null) {
			string amlText = aml.StartsWith("<?xml", StringComparison.Ordinal) ? aml : "<?xml version='1.0' encoding='utf-8' ?>" + aml;

			byte[] bytesReq = Encoding.UTF8.GetBytes(amlText);
			var httpRequest = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(url, ccProvider);

			httpRequest.Method = "POST";
			httpRequest.ContentLength = bytesReq.Length;
			httpRequest.ContentType = "text/xml";
			httpRequest.KeepAlive = false;
			// Timeout.Infinite (-1) disables the limit and a positive value is in milliseconds. 0
			// keeps the request's default Timeout, which RegisterTimeout still enforces.
			if (timeout == Timeout.Infinite) {
				httpRequest.Timeout = Timeout.Infinite;
			} else if (timeout > 0) {
				httpRequest.Timeout = timeout;
			}

			shcallback.Invoke(httpRequest, data);
			var state = new AsyncRequestState(httpRequest, bytesReq, responseCallback, data);
			if (callback == null) {
				callback = EndRequestStreamCallback;
			}
			RegisterTimeout(httpRequest.BeginGetRequestStream(callback, state), httpRequest);
			return callback;
		}

		/// <summary>
		/// Blocking variant that writes the whole body, reads the full reply and parses it as XML.
		/// A WebException from a failed request, or an XmlException from a reply that is not XML,
		/// reaches the caller after the streams are closed. shcallback may be null.
		/// </summary>
		internal static XmlDocument SendSyncRequest(Uri url, string aml, ICookieContainerProvider ccProvider, SetHttpHeadersCallback shcallback, object data) {
			var encoding = new UTF8Encoding();
			var amlText = aml.StartsWith("<?xml", StringComparison.Ordinal) ? aml : "<?xml version='1.0' encoding='utf-8' ?>" + aml;

			byte[] bytesReq = encoding.GetBytes(amlText);
			var httpRequest = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(url, ccProvider);

			httpRequest.Method = "POST";
			httpRequest.ContentLength = bytesReq.Length;
			httpRequest.ContentType = "text/xml";
			httpRequest.KeepAlive = false;

			if (shcallback != null)
				shcallback.Invoke(httpRequest, data);
			Stream stream = null;
			StreamReader reader = null;
			WebResponse response = null;
			var result = WindowsAuthenticationHelper.CreateXmlDocument();
			try {
				stream = httpRequest.GetRequestStream();
				stream.Write(bytesReq, 0, bytesReq.Length);
			} finally {
				if (stream != null)
					stream.Close();
			}

			try {
				response = httpRequest.GetResponse();
				reader = new StreamReader(response.GetResponseStream());
				string res = reader.ReadToEnd();
				result.LoadXml(res);
			} finally {
				if (reader != null)
					reader.Close();
				if (response != null)
					response.Close();
			}

			return result;
		}

		/// <summary>
		/// Null or empty values add no header. For example, a call with no password sends only
		/// SOAPAction, AUTHUSER and DATABASE.
		/// </summary>
		internal static void SetStandardHeaders(HttpWebRequest webRequest, string soapAction, string user, string password, string database) {
			if (!string.IsNullOrEmpty(soapAction)) {
				webRequest.Headers.Add(HeaderSoapAction, soapAction);
			}
			if (!string.IsNullOrEmpty(user)) {
				webRequest.Headers.Add(HeaderUser, user);
			}
			if (!string.IsNullOrEmpty(password)) {
				webRequest.Headers.Add(HeaderPassword, password);
			}
			if (!string.IsNullOrEmpty(database)) {
				webRequest.Headers.Add(HeaderDatabase, database);
			}
		}

		/// <summary>
		/// Builds a SOAP envelope whose Body holds a Fault with faultcode SOAP-ENV:Server, the
		/// message as faultstring, and a detail with af:legacy_detail and af:legacy_faultactor. The
		/// faultactor holds the current stack trace only when isNeedAppendStack is true. A null
		/// message becomes empty text.
		/// </summary>
		internal static XmlDocument MakeFault(string errorMessage, bool isNeedAppendStack) {
			XmlDocument xmlDom = CreateXmlDocument();
			XmlElement body = MakeBody(xmlDom);

			var fault = (XmlElement)body.AppendChild(xmlDom.CreateElement("SOAP-ENV", "Fault", "http://schemas.xmlsoap.org/soap/envelope/"));
			var namespaceAttribute = xmlDom.CreateAttribute("xmlns:af");
			namespaceAttribute.InnerText = "http://www.aras.com/InnovatorFault";
			fault.SetAttributeNode(namespaceAttribute);

			XmlElement faultcode = xmlDom.CreateElement("faultcode");
			faultcode.InnerText = "SOAP-ENV:Server";
			fault.AppendChild(faultcode);
			XmlElement faultstring = xmlDom.CreateElement("faultstring");
			faultstring.InnerText = string.IsNullOrEmpty(errorMessage) ? "" : errorMessage;
			fault.AppendChild(faultstring);

			XmlElement detail = xmlDom.CreateElement("detail");

			var legDetail = (XmlElement)detail.AppendChild(xmlDom.CreateElement("af", "legacy_detail", namespaceAttribute.InnerText));
			legDetail.InnerText = errorMessage ?? String.Empty;
			detail.AppendChild(legDetail);

			var faultActor = (XmlElement)detail.AppendChild(xmlDom.CreateElement("af", "legacy_faultactor", namespaceAttribute.InnerText));
			if (isNeedAppendStack) {
				faultActor.InnerText = Environment.StackTrace;
			}

			detail.AppendChild(faultActor);
			fault.AppendChild(detail);
			return xmlDom;
		}

		/// <summary>
		/// Whitespace text nodes are kept instead of dropped when XML is loaded into this document.
		/// </summary>
		internal static XmlDocument CreateXmlDocument() {
			XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
			doc.PreserveWhitespace = true;
			return doc;
		}

		/// <summary>
		/// Puts a new Envelope/Body pair at the root, replacing any existing root element, and
		/// returns the Body for the caller to fill.
		/// </summary>
		internal static XmlElement MakeBody(XmlDocument xmlDom) {
			var envelope = xmlDom.CreateElement("SOAP-ENV", "Envelope", "http://schemas.xmlsoap.org/soap/envelope/");
			var body = (XmlElement)envelope.AppendChild(xmlDom.CreateElement("SOAP-ENV", "Body", "http://schemas.xmlsoap.org/soap/envelope/"));

			if (xmlDom.DocumentElement != null)
				xmlDom.ReplaceChild(envelope, xmlDom.DocumentElement);
			else
				xmlDom.AppendChild(envelope);
			return body;
		}

		/// <summary>
		/// Second asynchronous step, which writes the body bytes and then starts waiting for the
		/// response under the same timeout. A failure here reports a fault to the callback and ends
		/// the chain without requesting a response.
		/// </summary>
		private static void EndRequestStreamCallback(IAsyncResult asyncResult) {
			var rs = (AsyncRequestState)asyncResult.AsyncState;
			Stream newStream = null;
			try {
				newStream = rs.WebRequest.EndGetRequestStream(asyncResult);
				newStream.Write(rs.Xml, 0, rs.Xml.Length);
			} catch (Exception ex) {
				if (rs.ResponseCallback != null) {
					var ars = new AsyncResponseState(rs.Data, MakeFault(ex.Message, false), Encoding.UTF8.GetString(rs.Xml));
					rs.ResponseCallback(ars);
				}
				return;
			} finally {
				if (newStream != null)
					newStream.Close();
			}

			RegisterTimeout(rs.WebRequest.BeginGetResponse(ResponseCallback, rs), rs.WebRequest);
		}

		/// <summary>
		/// An asynchronous request does not heed its Timeout, so it is aborted once the Timeout
		/// passes without the step completing.
		/// </summary>
		internal static void RegisterTimeout(IAsyncResult result, HttpWebRequest request) {
			// The wait fires once. On timeout it aborts the request, which makes the pending End
			// call throw, so the callback path reports a fault.
			if (request.Timeout != Timeout.Infinite) {
				ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, (state, timedOut) => { if (timedOut) { ((HttpWebRequest)state).Abort(); } }, request, request.Timeout, true);
			}
		}

		/// <summary>
		/// Last asynchronous step, which reads and parses the reply and passes it to the callback
		/// with the caller data and the request text. Any failure reaches the callback as a fault
		/// instead, including an abort from RegisterTimeout or a reply that is not XML. With a null
		/// callback the result is dropped.
		/// </summary>
		internal static void ResponseCallback(IAsyncResult asyncResult) {
			StreamReader reader = null;
			WebResponse response = null;
			var asyncState = (AsyncRequestState)asyncResult.AsyncState;
			ResponseCallback callback = asyncState.ResponseCallback;
			try {
				response = asyncState.WebRequest.EndGetResponse(asyncResult);
				reader = new StreamReader(response.GetResponseStream());
				string res = reader.ReadToEnd();
				XmlDocument result = WindowsAuthenticationHelper.CreateXmlDocument();
				result.LoadXml(res);
				if (callback != null) {
					var ars = new AsyncResponseState(asyncState.Data, result, Encoding.UTF8.GetString(asyncState.Xml));
					callback(ars);
				}
			} catch (Exception ex) {
				if (callback != null) {
					var ars = new AsyncResponseState(asyncState.Data, MakeFault(ex.Message, false), Encoding.UTF8.GetString(asyncState.Xml));
					callback(ars);
				}
			} finally {
				if (reader != null)
					reader.Close();
				if (response != null)
					response.Close();
			}
		}
	}

	/// <summary>
	/// Carries one request through the asynchronous steps. Xml holds the encoded request body,
	/// which is decoded back to text for the result.
	/// </summary>
	internal class AsyncRequestState {
		internal HttpWebRequest WebRequest {
			get;
			private set;
		}

		internal byte[] Xml {
			get;
			private set;
		}

		internal ResponseCallback ResponseCallback {
			get;
			private set;
		}

		internal object Data {
			get;
			private set;
		}

		public AsyncRequestState(HttpWebRequest webRequest, byte[] bytesReq, ResponseCallback responseCallback, object data) {
			WebRequest = webRequest;
			Xml = bytesReq;
			ResponseCallback = responseCallback;
			Data = data;
		}
	}
}
