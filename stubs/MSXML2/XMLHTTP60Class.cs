// Stand-in for MSXML 6's XMLHTTP request class (the COM class MSXML2.XMLHTTP.6.0, msxml6.dll),
// which cannot be created here: 030's COM import of it (030_ArasClient/src/MSXML2/XMLHTTP60Class.cs)
// stays out of the build and 030's request wrappers create this class under the same name. It sends
// real requests through HttpWebRequest: synchronously, or on a pool thread when open is asked for
// async, then calling the onreadystatechange handler (a delegate here, where a script would pass a
// function) as the state moves on.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;

namespace MSXML2
{
    public class XMLHTTP60Class : XMLHTTP40, IXMLHTTPRequest
    {
        private HttpWebRequest request;
        private bool async;
        private HttpWebResponse response;
        private byte[] body;
        private Delegate handler;
        private int state;

        public void open(string bstrMethod, string bstrUrl, object varAsync, object bstrUser, object bstrPassword)
        {
            request = (HttpWebRequest)WebRequest.Create(bstrUrl);
            request.Method = bstrMethod;
            // Only a boolean true makes the request asynchronous, so an omitted or non-boolean
            // varAsync sends synchronously, unlike MSXML, where asynchronous is the default.
            async = varAsync is bool && (bool)varAsync;
            if (bstrUser is string)
            {
                request.Credentials = new NetworkCredential((string)bstrUser, bstrPassword as string);
            }
            response = null;
            body = null;
            SetState(1);
        }

        public void setRequestHeader(string bstrHeader, string bstrValue)
        {
            if (string.Equals(bstrHeader, "Content-Type", StringComparison.OrdinalIgnoreCase))
            {
                request.ContentType = bstrValue;
            }
            else
            {
                // Headers that HttpWebRequest reserves to its own properties, such as Accept or
                // User-Agent, throw ArgumentException here, where MSXML's setRequestHeader accepts
                // them.
                request.Headers[bstrHeader] = bstrValue;
            }
        }

        public void send(object varBody)
        {
            byte[] data = varBody as byte[];
            if (data == null && varBody is string)
            {
                data = Encoding.UTF8.GetBytes((string)varBody);
            }
            if (data != null && data.Length > 0)
            {
                using (Stream stream = request.GetRequestStream())
                {
                    stream.Write(data, 0, data.Length);
                }
            }
            if (async)
            {
                ThreadPool.QueueUserWorkItem(delegate
                {
                    try
                    {
                        Receive();
                    }
                    catch (WebException)
                    {
                        // No answer: the request ends with status 0, as a script sees it.
                        SetState(4);
                    }
                });
            }
            else
            {
                Receive();
            }
        }

        private void Receive()
        {
            HttpWebResponse received;
            try
            {
                received = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException e)
            {
                received = e.Response as HttpWebResponse;
                if (received == null)
                {
                    throw;
                }
            }
            using (MemoryStream content = new MemoryStream())
            {
                using (Stream stream = received.GetResponseStream())
                {
                    stream.CopyTo(content);
                }
                body = content.ToArray();
            }
            response = received;
            received.Close();
            // readyState goes straight from 1 to 4, so the states 2 and 3 that MSXML passes
            // through never occur here.
            SetState(4);
        }

        private void SetState(int value)
        {
            state = value;
            if (handler != null)
            {
                handler.DynamicInvoke();
            }
        }

        public void abort()
        {
            if (request != null)
            {
                request.Abort();
            }
            state = 0;
        }

        public string getResponseHeader(string bstrHeader)
        {
            return response.Headers[bstrHeader];
        }

        public string getAllResponseHeaders()
        {
            StringBuilder headers = new StringBuilder();
            foreach (string name in response.Headers.AllKeys)
            {
                headers.Append(name).Append(": ").Append(response.Headers[name]).Append("\r\n");
            }
            return headers.ToString();
        }

        public int status
        {
            get { return response == null ? 0 : (int)response.StatusCode; }
        }

        public string statusText
        {
            get { return response.StatusDescription; }
        }

        public object responseXML
        {
            get
            {
                // A System.Xml XmlDocument stands in for MSXML's DOM document; text that does not
                // parse gives an empty document with no parseError to read.
                XmlDocument document = new XmlDocument();
                try
                {
                    document.LoadXml(responseText);
                }
                catch (XmlException)
                {
                }
                return document;
            }
        }

        public string responseText
        {
            get
            {
                string contentType = response.ContentType ?? "";
                int at = contentType.IndexOf("charset=", StringComparison.OrdinalIgnoreCase);
                Encoding encoding = at < 0 ? Encoding.UTF8 : Encoding.GetEncoding(contentType.Substring(at + 8).Split(';')[0].Trim('"', ' '));
                return encoding.GetString(body);
            }
        }

        public object responseBody
        {
            get { return body; }
        }

        public object responseStream
        {
            get { return new MemoryStream(body, false); }
        }

        public int readyState
        {
            get { return state; }
        }

        public object onreadystatechange
        {
            set { handler = value as Delegate; }
        }
    }
}
