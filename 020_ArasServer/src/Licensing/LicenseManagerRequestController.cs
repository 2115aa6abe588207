/*
 * Lets licensing code run only the request setup steps, database init, session i18n and
 * authentication, in the same order as ProcessRequest but without producing a response.
 */
using Aras.Server.Core;

namespace Aras.Server.Licensing
{
    internal class LicenseManagerRequestController: SoapActionRequestController
    {
        internal LicenseManagerRequestController(CallContext callContext): base(callContext)
        {
            
        }

        internal void InitializeDatabaseAndAuthentificate()
        {
            CCO.DB.InitDataBase();
            I18nSessionContext.Init(CCO);
            this.PerformAuthentification();
        }
    }
}
