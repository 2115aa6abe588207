using System;
using System.Net;
using System.Xml;

namespace Aras.Net
{
	public static class WindowsAuthenticationHelper
	{
		public static XmlDocument CreateXmlDocument()
		{
			return XmlHelper.CreateXmlDocument();
		}

		/// <summary>
		/// The request authenticates as the current Windows user unless the caller sets other
		/// credentials.
		/// </summary>
		public static HttpWebRequest CreateHttpWebRequest(Uri uri)
		{
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(uri);
			request.UseDefaultCredentials = true;
			return request;
		}
	}
}
