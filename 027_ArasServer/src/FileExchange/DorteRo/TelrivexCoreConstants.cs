/*
 * Fixed identifiers for the external exchange service: the provider name written into transaction
 * items, the service endpoint, company and community names, and a numeric community id.
 */
namespace Aras.Server.FileExchange.DorteRo {
	internal static class TelrivexCoreConstants {
		internal const string TelrivexServiceProvider = "Aras.TelrivexTRUAras";
		internal const string TelrivexServiceUrl = "https://exchange.example:83/TRUCoreWebServiceNew/Service.asmx";
		internal const string TelrivexArasCompany = "TRUARAS";
		internal const string TelrivexArasCommunity = "ARASDX";
		internal static int TelrivexArasCommunityId = 0x26;
			
	}
}
