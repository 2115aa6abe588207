/*
 * Holds the web-service proxy that every derived wrapper calls through. The license constructor
 * builds a new proxy, points it at the configured or built-in endpoint and attaches the license.
 * The other constructor reuses an existing proxy, so objects derived from one user share it, and
 * disposing any of them disposes that shared proxy.
 */
using System;
using System.Configuration;
using Aras.Webservices.TruCore;

namespace Aras.Server.FileExchange.DorteRo
{
    public abstract class TruCoreBase : IDisposable
    {
        protected TruCoreBase(String license)
        {
            TruCoreService = new Service();
            var config = (TelrivexCoreConfigurationSection) ConfigurationManager.GetSection("Telrivex");
            // Without a "Telrivex" config section or a configured URL, the built-in endpoint is
            // used.
            TruCoreService.Url = (config != null && config.TelrivexService.Url != null) ? 
                                 config.TelrivexService.Url.ToString() :
                                 "https://fileservice.example:83/TRUCoreWebServiceNew/Service.asmx";
            if (config != null && config.TelrivexService.CommunityId.HasValue)
            {
                // Sets a static value that TruCoreUser later reads to pick the community for new
                // upload transactions.
                TelrivexCoreConstants.TelrivexArasCommunityId = config.TelrivexService.CommunityId.Value;
            }
            
            TruCoreService.licenseInfoValue = new licenseInfo { license = license };
        }

        protected TruCoreBase(Service svc)
        {
            // No configuration is read here: the endpoint and license come with the passed proxy.
            TruCoreService = svc;
        }

        public Service TruCoreService { get; private set; }

        #region IDisposable pattern implementation

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(Boolean disposing)
        {
            if (TruCoreService != null)
            {
                TruCoreService.Dispose();
            }
        }

        #endregion
    }
}
