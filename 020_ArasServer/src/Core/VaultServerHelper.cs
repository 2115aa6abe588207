/*
 * Keeps a per-request flag in HttpContext.Items saying whether a vault token passed its check.
 */
using System.Web;
using Aras.Utils;

namespace Aras.Server.Core
{
	internal static class VaultServerHelper
	{
		private const string IsVaultRequestKey = "isVaultServerRequest";

		public static void EnsureAndSaveVaultToken(string token)
		{
			var isTokenActive = VaultServerTokenGenerator.CheckToken(token);
			// Stored before the throw, so a rejected token still reads as false; Items.Add rejects
			// a second call in the same request.
			HttpContext.Current.Items.Add(IsVaultRequestKey, isTokenActive);

			if (!isTokenActive)
			{
				throw new InnovatorServerException("Vault server token expired or missing.");
			}
		}

		public static bool IsVaultRequest()
		{
			var isVaultRequest = false;

			if (HttpContext.Current.Items[IsVaultRequestKey] is bool)
			{
				isVaultRequest = (bool) HttpContext.Current.Items[IsVaultRequestKey];
			}
			
			return isVaultRequest;
		}
	}
}
