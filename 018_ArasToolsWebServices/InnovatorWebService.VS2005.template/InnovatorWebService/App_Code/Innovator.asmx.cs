using System.Configuration;
using System.Web.Services;
using System.Web.Services.Protocols;
using Aras.IOM;

namespace Aras.Tools.WebServices
{
	/// <summary>
	/// The generated web service: WSGenerator writes the typed web methods into the region below
	/// and the service name into the attribute.
	/// </summary>
	[WebService(Namespace = "http://www.aras.com/", Name = "ServiceName")]
	[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
	public class GeneratedService : WebService
	{
		#region GENERATED WEB METHODS
		#endregion

		/// <summary>
		/// The session keeps the logged-in connection; the first call logs in with the account
		/// named in web.config.
		/// </summary>
		private Innovator GetInnovator()
		{
			Innovator innovator = Session["Connection"] as Innovator;
			if (innovator == null)
			{
				HttpServerConnection connection = IomFactory.CreateHttpServerConnection(
					ConfigurationManager.AppSettings["ServerUrl"],
					ConfigurationManager.AppSettings["Database"],
					ConfigurationManager.AppSettings["UserName"],
					ConfigurationManager.AppSettings["Password"]);
				CheckResponse(connection.Login());
				innovator = IomFactory.CreateInnovator(connection);
				Session["Connection"] = innovator;
			}
			return innovator;
		}

		private static Item CheckResponse(Item response)
		{
			if (response.isError())
				throw new SoapException(response.getErrorString(), SoapException.ServerFaultCode);
			return response;
		}

		protected Item _SendRequest(IInnovatorWSO request, string action, int levels)
		{
			Item item = request.ConvertToItem(GetInnovator(), action, levels);
			return CheckResponse(item.apply());
		}

		protected Item _SendRequest(string aml)
		{
			return CheckResponse(GetInnovator().applyAML(aml));
		}
	}
}
