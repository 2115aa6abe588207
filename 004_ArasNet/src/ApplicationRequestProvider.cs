using System;
using System.Net;

namespace Aras.Net
{
	public class ApplicationRequestProvider
	{
		private static readonly ApplicationRequestProvider _instance = new ApplicationRequestProvider();

		private ApplicationRequestProvider()
		{
		}

		public static ApplicationRequestProvider Instance
		{
			get { return _instance; }
		}

		public WebRequest GetWebRequest(Uri uri, ICookieContainerProvider cookieContainerProvider)
		{
			return GetWebRequest((HttpWebRequest)WebRequest.Create(uri), cookieContainerProvider);
		}

		/// <summary>
		/// The request sends the provider's cookies and stores the cookies of its response there.
		/// </summary>
		public WebRequest GetWebRequest(HttpWebRequest request, ICookieContainerProvider cookieContainerProvider)
		{
			request.CookieContainer = cookieContainerProvider.CookieContainer;
			return request;
		}
	}
}
