/*
 * Exposes license operations as session-enabled ASP.NET web methods that forward to a
 * LicenseManager. Each method first builds the manager through InitLicenseManager, then delegates,
 * and in a finally block disposes the call context only when this class created it. A context
 * passed to the internal constructor belongs to the caller and is reused as is. The public
 * constructor leaves it null, so the first call builds one from the current HTTP request, sets it
 * as the current server context, and initializes the database and authentication before the
 * manager is made.
 */
using Aras.IOME.Licensing;
using System.Web;
using System.Web.Script.Services;
using System.Web.Services;
using Aras.Server.Core;
using Aras.Server.Security;

namespace Aras.Server.Licensing
{
    class LicenseManagerWebService : WebService, ILicenseManagerWebService
    {
        /// <summary>
        /// Null until InitLicenseManager runs, unless supplied by the internal constructor.
        /// </summary>
        private CallContext _callContext;
        /// <summary>
        /// True only when InitLicenseManager created the context; it decides both the database and
        /// authentication setup and the disposal.
        /// </summary>
        private bool _callContextCreatedFromScratch;
        private LicenseManager _licenseManager;

        public LicenseManagerWebService() {}

        internal LicenseManagerWebService(CallContext callContext)
        {
            _callContext = callContext;
        }
        
        /// <summary>
        /// Must run before any use of _licenseManager; each web method calls it, and it builds a
        /// new LicenseManager every time.
        /// </summary>
        private void InitLicenseManager()
        {
            if (_callContext == null)
            {
                _callContextCreatedFromScratch = true;
                _callContext = new CallContext(HttpContext.Current);
                InnovatorServerContext.InitCurrent(_callContext);
            }

            var requestController = new LicenseManagerRequestController(_callContext);
            // For a supplied context, database setup and authentication are not run here.
            if (_callContextCreatedFromScratch)
            {
                requestController.InitializeDatabaseAndAuthentificate();
            }
            _licenseManager = new LicenseManager(_callContext);
        }

        #region ILicenseManagerWebService Members

        /// <summary>
        /// Reachable by POST only through script services; session state is enabled for the web
        /// method.
        /// </summary>
        [ScriptMethod(UseHttpGet = false)]
        [WebMethod(EnableSession = true)]
        public string ConsumeLicense(string featureName)
        {
            try
            {
                InitLicenseManager();
                return _licenseManager.ConsumeLicense(featureName);
            }
            finally
            {
                // Disposing here, even when the call throws, releases the context this class made;
                // a supplied context stays with its owner.
                if (_callContextCreatedFromScratch)
                {
                    _callContext.Dispose();
                }
            }
        }

        [ScriptMethod(UseHttpGet = false)]
        [WebMethod(EnableSession = true)]
        public void ReleaseLicense(string id)
        {
            try
            {
                InitLicenseManager();
                _licenseManager.ReleaseLicense(id);
            }
            finally
            {
                if (_callContextCreatedFromScratch)
                {
                    _callContext.Dispose();
                }
            }
        }

        [ScriptMethod(UseHttpGet = false)]
        [WebMethod(EnableSession = true)]
        public string GetServerInfo()
        {
            try
            {
                InitLicenseManager();
                return _licenseManager.GetServerInfo();
            }
            finally
            {
                if (_callContextCreatedFromScratch)
                {
                    _callContext.Dispose();
                }
            }
        }

        [ScriptMethod(UseHttpGet = false)]
        [WebMethod(EnableSession = true)]
        public string GetFeatureTree()
        {
            try
            {
                InitLicenseManager();
                return _licenseManager.GetFeatureTree();
            }
            finally
            {
                if (_callContextCreatedFromScratch)
                {
                    _callContext.Dispose();
                }
            }
        }

        [ScriptMethod(UseHttpGet = false)]
        [WebMethod(EnableSession = true)]
        public void UpdateFeatureTree(string encryptedFeatureTree)
        {
            try
            {
                InitLicenseManager();
                _licenseManager.UpdateFeatureTree(encryptedFeatureTree);
            }
            finally
            {
                if (_callContextCreatedFromScratch)
                {
                    _callContext.Dispose();
                }
            }
        }

        [ScriptMethod(UseHttpGet = false)]
        [WebMethod(EnableSession = true)]
        public void ImportFeatureLicense(string encryptedFeatureLicense)
        {
            try
            {
                InitLicenseManager();
                _licenseManager.ImportFeatureLicense(encryptedFeatureLicense);
            }
            finally
            {
                if (_callContextCreatedFromScratch)
                {
                    _callContext.Dispose();
                }
            }
        }

        #endregion
    }
}
