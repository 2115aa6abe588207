/*
 * Puts the given certificate on the WCF client's credentials under the same https-and-certificate
 * condition as ConfigureClientCredentialType; otherwise nothing changes.
 */
using System;
using System.ServiceModel;

namespace Aras.Net
{
	internal static class ClientBaseExtensions
	{
		internal static void SetClientCertificate<TChannel>(this ClientBase<TChannel> client, Uri uri, System.Security.Cryptography.X509Certificates.X509Certificate2 clientCertificate) where TChannel : class
		{
			if (uri.Scheme == Uri.UriSchemeHttps && clientCertificate != null)
			{
				client.ClientCredentials.ClientCertificate.Certificate = clientCertificate;
			}
		}
	}
}
