/*
 * Serves metadata-cache requests. Each method builds the matching request controller with true as
 * its second argument and runs it through GetResultXml, which returns the controller's
 * ProcessRequest result. The constructor requires a call context and initializes the current
 * server context with it before any controller exists. Subclasses reuse both the context and
 * GetResultXml.
 */
using System;
using Aras.Server.Core;
using Aras.I18NUtils;

namespace Aras.Server.Core.MetadataCacheService
{
    class GetItemForCache
    {
        protected CallContext CCO;

        internal GetItemForCache(CallContext Context)
        {
            if (Context != null)
            {
                CCO = Context;
            }
            else
            {
                throw new ArgumentNullException("Context");
            }
            InnovatorServerContext.InitCurrent(CCO); 
        }

        internal IResponse GetItemType()
        {
            // Each call builds a fresh controller, so no controller state carries over between
            // requests.
            ItemTypeRequestController rc = new ItemTypeRequestController(CCO, true);
            return GetResultXml(rc);
        }

        internal IResponse GetRelationshipType()
        {
            RelationshipTypeRequestController rc = new RelationshipTypeRequestController(CCO, true);
            return GetResultXml(rc);
        }

        internal IResponse GetForm()
        {
            FormRequestController rc = new FormRequestController(CCO, true);
            return GetResultXml(rc);
        }

        internal IResponse GetClientMethod()
        {
            ClientMethodRequestController rc = new ClientMethodRequestController(CCO, true);
            return GetResultXml(rc);
        }
        
        internal IResponse GetIdentity()
        {
            IdentityRequestController rc = new IdentityRequestController(CCO, true);
            return GetResultXml(rc);
        }

        internal IResponse GetSearchMode()
        {
            SearchModeRequestController rc = new SearchModeRequestController(CCO, true);
            return GetResultXml(rc);

        }

        internal IResponse GetList()
        {
            ListRequestController rc = new ListRequestController(CCO, true);
            return GetResultXml(rc);
        }

        internal IResponse GetResultXml(IInnovatorRequestController rc)
        {
            // The startup_catchp value is read before the request runs. When it is set, a
            // ThreadAbortException's message is traced before the rethrow; otherwise the exception
            // is rethrown untouched. Other exceptions pass through uncaught.
            bool startup_catchp = CCO.Utilities.startup_catchp();
            try
            {
                return rc.ProcessRequest();
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                if (!startup_catchp)
                {
                    throw;
                }
                else
                {
                    CCO.ContextII.WriteTrace("Exception", ex.Message);
                    throw;
                }
            }
        }
    }
}
