using System.IO;
using System.Net;
using System.Text;
using System.Xml;
using Aras.Net;

namespace Aras.Tools
{
	/// <summary>
	/// Sends several proxied requests and answers with one SOAP response that holds the items of
	/// every response's Result, in the order of the requests. When no response has a Result (all
	/// are faults), the first response is answered as it came.
	/// </summary>
	internal class ProxyRequestContainer : ProxyHttpWebRequest
	{
		private const string BodyPath = "/*[local-name()='Envelope']/*[local-name()='Body']";

		private readonly ProxyHttpWebRequest[] _requests;

		public ProxyRequestContainer(ProxyHttpWebRequest[] requests)
		{
			_requests = requests;
		}

		public override WebResponse GetResponse()
		{
			XmlDocument combined = null;
			XmlNode combinedResult = null;
			string first = null;
			foreach (ProxyHttpWebRequest request in _requests)
			{
				XmlDocument answer = WindowsAuthenticationHelper.CreateXmlDocument();
				using (WebResponse response = request.GetResponse())
				using (StreamReader reader = new StreamReader(response.GetResponseStream()))
				{
					string text = reader.ReadToEnd();
					if (first == null) first = text;
					answer.LoadXml(text);
				}
				XmlNode result = answer.SelectSingleNode(BodyPath + "/Result");
				if (result == null) continue;
				if (combined == null)
				{
					combined = answer;
					combinedResult = result;
					continue;
				}
				foreach (XmlNode item in result.ChildNodes)
					combinedResult.AppendChild(combined.ImportNode(item, true));
			}
			return new CombinedResponse(combined != null ? combined.OuterXml : first);
		}

		private class CombinedResponse : WebResponse
		{
			private readonly byte[] _body;

			public CombinedResponse(string body)
			{
				_body = Encoding.UTF8.GetBytes(body ?? string.Empty);
			}

			public override string ContentType
			{
				get { return "text/xml; charset=utf-8"; }
			}

			public override long ContentLength
			{
				get { return _body.Length; }
			}

			public override Stream GetResponseStream()
			{
				return new MemoryStream(_body, false);
			}
		}
	}
}
