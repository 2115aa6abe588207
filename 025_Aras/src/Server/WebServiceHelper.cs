/*
 * Posts XML messages over HTTP, either synchronously, returning the parsed reply, or
 * asynchronously as a chain of callbacks. In the async path, SendAsyncRequest prepares the request
 * and starts opening its stream. EndRequestStreamCallback then writes the body and starts the
 * response, and ResponseCallback parses the reply and hands an AsyncResponseState to the caller's
 * delegate. An AsyncRequestState object carries the request, body bytes, delegate and caller data
 * from step to step. Each step turns exceptions into SOAP fault documents instead of throwing
 * them, and RegisterTimeout aborts a request whose finite timeout runs out.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;
using Aras.Net;

namespace Aras.Server
{
	/// <summary>
	/// Result passed to the caller's delegate: the caller's data, the parsed reply or a fault
	/// document, and the request XML text. Xml stays empty when the two-argument constructor is
	/// used.
	/// </summary>
	internal class AsyncResponseState
	{
		internal object Data { get; private set; }		
		internal XmlDocument Doc { get; private set; }
		internal string Xml { get; private set; }

		internal AsyncResponseState(object data, XmlDocument doc)
		{
			Data = data;
			Doc = doc;
			Xml = string.Empty;
		}

		internal AsyncResponseState(object data, XmlDocument doc, string xml) : this(data, doc)
		{
			Xml = xml;
		}
	}

	internal class HttpHeaderData
	{
		internal string SOAPAction { get; set; }
		internal string User { get; private set; }
		internal string Password { get; private set; }
		internal string Database { get; private set; }


		internal HttpHeaderData(string soapAction, string user, string password, string database)
		{
			SOAPAction = soapAction;
			User = user;
			Password = password;
			Database = database;
		}
	}

	/// <summary>
	/// Static helpers only; the private constructor stops instances being created.
	/// </summary>
	internal class RequestHelper
	{
		internal const string HeaderDatabase = @"DATABASE";
		internal const string HeaderUser = @"AUTHUSER";
		internal const string HeaderPassword = @"AUTHPASSWORD";
		internal const string HeaderSoapAction = @"SOAPAction";

		private RequestHelper()
		{
		}

		/// <summary>
		/// Returns the continuation actually used. A custom callback replaces
		/// EndRequestStreamCallback and must itself write ars.Xml and begin the response.
		/// shcallback is invoked without a null check here, so it must be supplied.
		/// </summary>
		internal static AsyncCallback SendAsyncRequest(Uri url, string aml, ICookieContainerProvider ccProvider, ResponseCallback responseCallback, SetHttpHeadersCallback shcallback, object data, int timeout = 0, AsyncCallback callback = null)
		{
			// The prefix check is ordinal and exact: "<Item/>" becomes "<?xml version='1.0'
			// encoding='utf-8' ?><Item/>", and so does "  <?xml ...", because of its leading
			// spaces.
			string xml = aml.StartsWith("<?xml", System.StringComparison.Ordinal) ? aml : "<?xml version='1.0' encoding='utf-8' ?>" + aml;

			byte[] bytesReq = Encoding.UTF8.GetBytes(xml);

			HttpWebRequest webRequest = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(url, ccProvider);
			webRequest.Method = @"POST";
			// The length must be the byte count, not the character count; "é" counts as 2 UTF-8
			// bytes.
			webRequest.ContentLength = bytesReq.Length;
			webRequest.ContentType = "text/xml";
			webRequest.KeepAlive = false;

			// A timeout of 0 keeps the request's default, -1 means infinite, and a positive value
			// is milliseconds.
			if (timeout == -1)
			{
				webRequest.Timeout = -1;
			}
			else if (timeout > 0)
			{
				webRequest.Timeout = timeout;
			}

			shcallback(webRequest, data);

			AsyncRequestState asyncRequestState = new AsyncRequestState(webRequest, bytesReq, responseCallback, data);
			
			if(callback == null){
				callback = new AsyncCallback(EndRequestStreamCallback);
			}
			
			IAsyncResult streamResult = webRequest.BeginGetRequestStream(callback, asyncRequestState);
			// Guards the stream-opening phase. A wait is still registered for timeout 0, because
			// HttpWebRequest's default timeout is finite.
			RegisterTimeout(streamResult, webRequest);
            
			return callback;
		}

		// Gets a response for an XML message by using Http Web Request protocol.
		internal static XmlDocument SendSyncRequest(Uri url, string aml, ICookieContainerProvider ccProvider, SetHttpHeadersCallback shcallback, object data)
		{
			// Unlike the async path, shcallback may be null here, and exceptions reach the caller
			// instead of becoming faults.
			UTF8Encoding encoding = new UTF8Encoding();

			//make sure xml prolog is there
			string xml = aml.StartsWith("<?xml", System.StringComparison.Ordinal) ? aml : "<?xml version='1.0' encoding='utf-8' ?>" + aml;

			byte[] bytesReq = encoding.GetBytes(xml);

			HttpWebRequest webRequest = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(url, ccProvider);
			webRequest.Method = @"POST";
			webRequest.ContentLength = bytesReq.Length;
			webRequest.ContentType = "text/xml";
			webRequest.KeepAlive = false;

			if (shcallback != null)
			{
				shcallback(webRequest, data);
			}

			Stream requestStream = null;
            StreamReader sr = null;
            WebResponse response = null;
            XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
			// The body has to be written and its stream closed before GetResponse is called.
			try
			{
				requestStream = webRequest.GetRequestStream();
				requestStream.Write(bytesReq, 0, bytesReq.Length);
			}
			finally
			{
				if (requestStream != null)
				{
					requestStream.Close();
				}
			}

            try
            {
                // GetResponse throws a WebException for error statuses, so error bodies are not
                // parsed here.
                response = webRequest.GetResponse();
                sr = new StreamReader(response.GetResponseStream());
                String responseXml = sr.ReadToEnd();
                doc.LoadXml(responseXml);
            }
            finally
            {
                if (sr != null) {
                    sr.Close();
                }
                if (response != null)
                {
                    response.Close();
                }
            }
            
			return doc;
		}

		/// <summary>
		/// Null or empty values are skipped, so the header is left out entirely rather than sent
		/// blank. Headers.Add appends, so calling this twice repeats the values.
		/// </summary>
		internal static void SetStandardHeaders(HttpWebRequest webRequest, string soapAction, string user, string password, string database)
		{
			if (!string.IsNullOrEmpty(soapAction))
			{
				webRequest.Headers.Add(HeaderSoapAction, soapAction);
			}

			if (!string.IsNullOrEmpty(user))
			{
				webRequest.Headers.Add(HeaderUser, user);
			}

			if (!string.IsNullOrEmpty(password))
			{
				webRequest.Headers.Add(HeaderPassword, password);
			}

			if (!string.IsNullOrEmpty(database))
			{
				webRequest.Headers.Add(HeaderDatabase, database);
			}
		}

		/// <summary>
		/// Builds Envelope/Body/Fault with faultcode SOAP-ENV:Server, a faultstring, and a detail
		/// element holding af:legacy_detail and af:legacy_faultactor. A null message becomes an
		/// empty string in both places.
		/// </summary>
		internal static XmlDocument MakeFault(string errorMessage, bool isNeedAppendStack)
		{
			XmlDocument xmlDoc = CreateXmlDocument();

			XmlElement bodyNode = MakeBody(xmlDoc);

			// Creating Fault Node
			XmlElement failNode = (XmlElement)bodyNode.AppendChild(xmlDoc.CreateElement("SOAP-ENV", "Fault", @"http://schemas.xmlsoap.org/soap/envelope/"));
			XmlAttribute xmlns_af = xmlDoc.CreateAttribute("xmlns:af");
			xmlns_af.InnerText = @"http://www.aras.com/InnovatorFault";
			failNode.SetAttributeNode(xmlns_af);
			
			// Creating faultcode Node
			XmlElement faultcodeNode = xmlDoc.CreateElement("faultcode");
			faultcodeNode.InnerText = @"SOAP-ENV:Server";
			failNode.AppendChild(faultcodeNode);

			// Creating faultstring Node
			XmlElement faultstringNode = xmlDoc.CreateElement("faultstring");
			faultstringNode.InnerText = String.IsNullOrEmpty(errorMessage) ? "" : errorMessage;	//'faultstring' node is required if SOAP message is malformed
			failNode.AppendChild(faultstringNode);

			// Creating detail Node
			XmlElement detailNode = xmlDoc.CreateElement("detail");

			XmlElement legacyDetailNode = (XmlElement)detailNode.AppendChild(xmlDoc.CreateElement("af", "legacy_detail", xmlns_af.InnerText));
			legacyDetailNode.InnerText = errorMessage ?? string.Empty;
			// AppendChild on a node that is already a child moves it to the end, so detail still
			// holds a single legacy_detail.
			detailNode.AppendChild(legacyDetailNode);

			XmlElement legacyFaultActorNode = (XmlElement)detailNode.AppendChild(xmlDoc.CreateElement("af", "legacy_faultactor", xmlns_af.InnerText));
			if (isNeedAppendStack) {
				// This is the stack at this point inside MakeFault, not the stack of the exception
				// that caused the fault.
				legacyFaultActorNode.InnerText = Environment.StackTrace;
			}
			detailNode.AppendChild(legacyFaultActorNode);

			
			failNode.AppendChild(detailNode);
			return xmlDoc;
		}

		internal static XmlDocument CreateXmlDocument()
		{
            // PreserveWhitespace keeps whitespace nodes intact through load and save. The reply
            // parsers call WindowsAuthenticationHelper directly and so do not get this setting.
            XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
			doc.PreserveWhitespace = true;
			return doc;
		}

		/// <summary>
		/// An existing root element and its content are replaced by the new Envelope; an empty
		/// document simply receives it. The Body element is returned for the caller to fill.
		/// </summary>
		internal static XmlElement MakeBody(XmlDocument xmlDom)
		{
			XmlElement envNode = xmlDom.CreateElement("SOAP-ENV", "Envelope", @"http://schemas.xmlsoap.org/soap/envelope/");
			XmlElement bodyNode = (XmlElement)envNode.AppendChild(xmlDom.CreateElement("SOAP-ENV", "Body", @"http://schemas.xmlsoap.org/soap/envelope/"));
			
			if (xmlDom.DocumentElement != null)
			{
				xmlDom.ReplaceChild(envNode, xmlDom.DocumentElement);
			}
			else
			{
				xmlDom.AppendChild(envNode);
			}
			
			return bodyNode;
		}

		/// <summary>
		/// Default continuation: writes the stored bytes, closes the stream, then asks for the
		/// response. An exception here is turned into a fault.
		/// </summary>
		private static void EndRequestStreamCallback(IAsyncResult asyncResult)
		{
			AsyncRequestState ars = (AsyncRequestState)asyncResult.AsyncState;
			Stream stream = null;
			try
			{
				stream = ars.WebRequest.EndGetRequestStream(asyncResult);

				stream.Write(ars.Xml, 0, ars.Xml.Length);
			}
			catch (Exception expt)
			{
				// Returning here means no response is requested after a failed write. The finally
				// block still closes the stream.
				SendFault(ars, expt);
				return;
			}
			finally
			{
				if (stream != null)
				{
					stream.Close();
				}
			}
			// Kept in a separate try so that a failure to start the response also becomes a fault,
			// after the stream is already closed.
			try
			{
				IAsyncResult responseResult = ars.WebRequest.BeginGetResponse(new AsyncCallback(ResponseCallback), ars);
				RegisterTimeout(responseResult, ars.WebRequest);
			}
			catch (Exception expt)
			{
				SendFault(ars, expt);
			}
		}

		/// <summary>
		/// With no delegate, the failure is dropped silently. The fault carries the original
		/// request text decoded from its bytes.
		/// </summary>
		private static void SendFault(AsyncRequestState ars, Exception expt)
		{
			if (ars.ResponseCallback != null)
			{
				ars.ResponseCallback(new AsyncResponseState(ars.Data, MakeFault(expt.Message, false), Encoding.UTF8.GetString(ars.Xml)));
			}
		}

		private static void RegisterTimeout(IAsyncResult result, HttpWebRequest request)
		{
			// Infinite timeouts get no wait. Otherwise, if the handle is not signalled within
			// request.Timeout milliseconds, the request is aborted once, and the pending End call
			// then throws into the fault path.
			if (request.Timeout != Timeout.Infinite)
			{
				ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, (state, timedOut) => { if (timedOut) { ((HttpWebRequest)state).Abort(); } }, request, request.Timeout, true);
			}
		}

		/// <summary>
		/// Reads the whole body as text and parses it. HTTP errors and malformed XML both reach the
		/// caller as a fault. An exception thrown by the caller's delegate on success also lands in
		/// the catch, so the delegate is called a second time with a fault.
		/// </summary>
		internal static void ResponseCallback(IAsyncResult asyncResult)
		{
			StreamReader sReader = null;
            WebResponse  response = null;
			AsyncRequestState ars = (AsyncRequestState)asyncResult.AsyncState;
			ResponseCallback resultCallback = ars.ResponseCallback;
			try
			{
                response = ars.WebRequest.EndGetResponse(asyncResult);
				sReader = new StreamReader(response.GetResponseStream());
                string result = sReader.ReadToEnd();

				XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
				doc.LoadXml(result);
				if (resultCallback != null)
				{
					AsyncResponseState arState = new AsyncResponseState(ars.Data, doc, Encoding.UTF8.GetString(ars.Xml));
					resultCallback(arState);
				}
			}
			catch (Exception expt)
			{
				if (resultCallback != null)
				{
					AsyncResponseState arState = new AsyncResponseState(ars.Data, MakeFault(expt.Message, false), Encoding.UTF8.GetString(ars.Xml));
					resultCallback(arState);
				}
			}
			finally
			{
				if (sReader != null)
				{
					sReader.Close();
				}
                if (response != null)
                {
                    response.Close();
                }
			}
		}
	}

	/// <summary>
	/// Carries one request through the async chain. Xml holds the encoded body bytes that get
	/// written and later decoded for AsyncResponseState.
	/// </summary>
	internal class AsyncRequestState
	{
		internal HttpWebRequest WebRequest { get; private set; }
		internal byte[] Xml { get; private set; }
		internal ResponseCallback ResponseCallback { get; private set; }
		internal object Data { get; private set; }

		public AsyncRequestState(HttpWebRequest webRequest, byte[] bytesReq, ResponseCallback responseCallback, object data)
		{
			WebRequest = webRequest;
			Xml = bytesReq;
			ResponseCallback = responseCallback;
			Data = data;
		}
	}
}
