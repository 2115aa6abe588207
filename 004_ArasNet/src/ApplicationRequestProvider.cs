/*
 * One shared instance creates web requests; when a request is HTTP it gets the given provider's
 * cookie container, so requests built with one provider share cookies.
 */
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
			WebRequest request = WebRequest.Create(uri);
			HttpWebRequest httpRequest = request as HttpWebRequest;
			// Requests for other schemes come back as created, and the provider is never read for
			// them.
			return httpRequest != null ? GetWebRequest(httpRequest, cookieContainerProvider) : request;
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
