/*
 * Wraps the request that a provider builds, reading provider.RetargetedRequest once at
 * construction, and forwards GetResponse to it; CombineRequests groups several wrappers into a
 * ProxyRequestContainer.
 */
using System.Net;

namespace Aras.Tools
{
	
	internal class ProxyHttpWebRequest
	{
		#region Properties

		private HttpWebRequest RetargetRequest { get; set; }

		#endregion

		#region Constructors

		protected ProxyHttpWebRequest()
		{ }

		public ProxyHttpWebRequest(BaseRetargetProvider provider)
		{
			RetargetRequest = provider.RetargetedRequest;
		}

		#endregion


		#region Methods

		public virtual WebResponse GetResponse()
		{
			return RetargetRequest.GetResponse();
		}

		public static ProxyHttpWebRequest CombineRequests(params ProxyHttpWebRequest[] requests)
		{
			return new ProxyRequestContainer(requests);
		}
		#endregion
	}
}
