using System;
using System.Collections.Generic;
using System.Net;

namespace Aras.Net
{
	public static class CookieContainerProviderFactory
	{
		private static readonly Dictionary<string, ICookieContainerProvider> ContextBasedProviders = new Dictionary<string, ICookieContainerProvider>(StringComparer.OrdinalIgnoreCase);

		/// <summary>
		/// Each call gives a new provider with its own cookies; requests made with the same
		/// provider share them.
		/// </summary>
		public static ICookieContainerProvider GetPerInstanceCookieContainerProvider()
		{
			return new CookieContainerProvider();
		}

		/// <summary>
		/// Every call for the same scheme, host and port gives the same provider, so all requests
		/// of the application to that server share one set of cookies.
		/// </summary>
		public static ICookieContainerProvider GetContextBasedCookieContainerProvider(Uri uri)
		{
			string baseUri = uri.GetLeftPart(UriPartial.Authority);
			lock (ContextBasedProviders)
			{
				ICookieContainerProvider provider;
				if (!ContextBasedProviders.TryGetValue(baseUri, out provider))
				{
					provider = new CookieContainerProvider();
					ContextBasedProviders.Add(baseUri, provider);
				}
				return provider;
			}
		}

		private sealed class CookieContainerProvider : ICookieContainerProvider
		{
			private readonly CookieContainer _cookieContainer = new CookieContainer();

			public CookieContainer CookieContainer
			{
				get { return _cookieContainer; }
			}
		}
	}
}
