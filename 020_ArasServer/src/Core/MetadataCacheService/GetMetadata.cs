/*
 * Reuses the base class's context handling and GetResultXml, but builds each request controller
 * with false as its second argument, where the base class passes true for the same controller
 * types. Each method returns whatever the controller's ProcessRequest yields under that setting.
 */
using Aras.Server.Core;
using Aras.I18NUtils;

namespace Aras.Server.Core.MetadataCacheService
{
    class GetMetadata : GetItemForCache
    {
        /// <summary>
        /// The base constructor rejects a null callContext with ArgumentNullException before any
        /// controller is built.
        /// </summary>
        internal GetMetadata(CallContext callContext)
            : base(callContext)
        {
        }

        internal IResponse GetItemTypesMetadata()
        {
            ItemTypeRequestController rc = new ItemTypeRequestController(CCO, false); 
            return GetResultXml(rc);
        }

        internal IResponse GetRelationshipTypesMetadata()
        {
            RelationshipTypeRequestController rc = new RelationshipTypeRequestController(CCO, false); 
            return GetResultXml(rc);
        }

        internal IResponse GetFormsMetadata()
        {
            FormRequestController rc = new FormRequestController(CCO, false); 
            return GetResultXml(rc);
        }

        internal IResponse GetClientMethodsMetadata()
        {
            ClientMethodRequestController rc = new ClientMethodRequestController(CCO, false); 
            return GetResultXml(rc);
        }

        internal IResponse GetListsMetadata()
        {
            ListRequestController rc = new ListRequestController(CCO, false); 
            return GetResultXml(rc);
        }

        internal IResponse GetIdentitiesMetadata()
        {
            IdentityRequestController rc = new IdentityRequestController(CCO, false); 
            return GetResultXml(rc);
        }

        /// <summary>
        /// Uses the same controller as the base GetSearchMode and differs only in passing false.
        /// </summary>
        internal IResponse GetLastModifiedSearchModeDate()
        {
            SearchModeRequestController rc = new SearchModeRequestController(CCO, false); 
            return GetResultXml(rc);
        }
    }
}
