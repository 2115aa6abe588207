/*
 * Sets the binding's transport client credential type to Certificate only for https addresses with
 * a certificate given; otherwise the binding is unchanged.
 */
using System;
using System.ServiceModel;

namespace Aras.Net
{
	internal static class BasicHttpBindingExtensions
	{
		internal static void ConfigureClientCredentialType(this BasicHttpBinding binding, Uri uri, System.Security.Cryptography.X509Certificates.X509Certificate2 clientCertificate)
		{
			if (uri.Scheme == Uri.UriSchemeHttps && clientCertificate != null)
			{
				binding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Certificate;
			}
		}
	}
}
