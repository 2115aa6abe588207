/*
 * Keeps fixed values in one place: a service provider name, a service endpoint address, company
 * and community names, and a numeric community id.
 */
namespace Aras.Server.FileExchange.DorteRo
{
    internal static class TelrivexCoreConstants
    {
        internal const string TelrivexServiceProvider = @"Aras.TelrivexTRUAras";
        internal const string TelrivexServiceUrl = @"https://my.telrivex.net:83/TRUCoreWebServiceNew/Service.asmx";

        internal const string TelrivexArasCompany = @"TRUARAS";

        internal const string TelrivexArasCommunity = @"ARASDX";

        internal static int TelrivexArasCommunityId = 38;
    }
}
