/*
 * Creates the file exchange service object for a feature. The public CreateExchangeService first
 * checks that the named ServiceProvider is active and consumes a license for the feature. It then
 * reads that license's additional data under a temporarily granted identity and calls the internal
 * overload. That overload repeats the active check, finds a type implementing the file exchange
 * interface in an already loaded provider assembly, and constructs it from the license data, a
 * fresh IOM connection and the current request URL.
 */
using System;
using System.Web;
using System.Data.SqlClient;
using System.Reflection;
using System.IO;
using System.Web.Services;
using System.Web.SessionState;
using System.Security.Principal;
using System.Globalization;

using Aras.IOM;
using Aras.Server.Core;
using Microsoft.VisualBasic;

using Aras.FileExchange;
using Aras.Server.Security;

namespace Aras.Server.FileExchange
{
	public sealed class FileExchangeServiceFactory
	{
		private const string NameInterface = "Aras.FileExchange.IFileExchangeService";

		private FileExchangeServiceFactory()
		{
			//not called
		}

		/// <summary>
		/// Creates instance of file exchange service
		/// </summary>
		public static IFileExchangeService CreateExchangeService(string featureName)
		{
			var ivcc = new IOMConnection(InnovatorServerContext.Current.CCO);
			var innovator = new Innovator(ivcc);
			if (!IsProviderActive(innovator, featureName))
				throw new ArgumentException(featureName + " service provider is not active");

			var id = innovator.ConsumeLicense(featureName);
			string ald = GetAdditionalLicenseData(innovator, id);
			
			return CreateExchangeService(featureName, ald);

		}

		internal static IFileExchangeService CreateExchangeService(string featureName, String additionalLicenseData)
		{
			var ivcc = new IOMConnection(InnovatorServerContext.Current.CCO);
			var innovator = new Innovator(ivcc);
			if (!IsProviderActive(innovator, featureName))
				throw new ArgumentException(featureName + " service provider is not active");

			// Only assemblies already loaded into the AppDomain are searched. Nothing here loads
			// the provider dll, so it must be loaded beforehand or a NotSupportedException
			// follows.
			var assemblyList = AppDomain.CurrentDomain.GetAssemblies();
			Type dynClass = null;
			foreach (var assembly in assemblyList) {
				// Only the provider's assembly (its dll file name, compared in lower case) is
				// searched.
				if (Strings.LCase(assembly.ManifestModule.Name) != Strings.LCase("Aras.Server.FileExchange.DorteRo.dll")) {
					continue;
				}

				var types = assembly.GetTypes();
				foreach (var type in types) {
					var typeInterfaces = type.GetInterfaces();
					foreach (var ti in typeInterfaces) {
						// Interface names are compared in lower case, so the match ignores case;
						// the first matching type in GetTypes order is taken.
						if (Strings.LCase(ti.FullName) != Strings.LCase(NameInterface)) {
							continue;
						}
						dynClass = type;
						break;
					}
					if (dynClass != null) {
						break;
					}
				}
			}

			// featureName only feeds the active check and this message; it doesn't affect which
			// type is chosen.
			if (dynClass == null)
				throw new NotSupportedException("File exchange service with name = '" + featureName + "' not found");

			// Needs HttpContext.Current, so this works only while handling an HTTP request.
			var baseUri = new Uri(HttpContext.Current.Request.Url.AbsoluteUri);
			object obj = null;
			// Each pass creates an instance from the same three arguments and obj keeps the
			// latest. With no public constructor the method returns null.
			foreach (var pinfo in dynClass.GetConstructors()) {
				var constructorParameters = new Object[] {
					additionalLicenseData, ivcc, baseUri
				};
				obj = dynClass.InvokeMember(pinfo.Name, BindingFlags.CreateInstance, null, obj, constructorParameters, CultureInfo.InvariantCulture);
			}

			return (IFileExchangeService)obj;

		}

		private static bool IsProviderActive(Innovator innovator, string providerName)
		{
			var sp = innovator.newItem("ServiceProvider", "get");
			sp.setProperty("name", providerName);
			sp.setProperty("active", "1");
			sp = sp.apply();
			// Any error result from the get counts as inactive.
			return !sp.isError();
		}

		private static String GetAdditionalLicenseData(Innovator innovator, String licenseId)
		{
			bool revokeIdentity = false;
			Identity id = null;
			Item license = innovator.newItem("Feature License", "get");
			license.setAttribute("select", "additional_license_data");
			license.setID(licenseId);
			String ald;
			try {
				id = Identity.GetByName("Vault Admin");
				revokeIdentity = Aras.Server.Security.Permissions.GrantIdentity(id);

				license = license.apply();
				
				if (license.isError())
					throw new InnovatorServerException(license.dom);
				
				ald = license.getProperty("additional_license_data");
			} finally {
				// Runs even if the apply fails or the error is thrown, and revokes only when
				// GrantIdentity returned true.
				if (revokeIdentity) {
					Aras.Server.Security.Permissions.RevokeIdentity(id);
				}
			}
			return ald;
		}
	}
}
