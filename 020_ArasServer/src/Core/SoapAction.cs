/*
 * Handles SOAP-style requests. ProcessRequest opens the database, initialises session localisation
 * and authenticates; GetResponse then reads the action and request XML, runs them in a transaction
 * through ProcessSoapAction and wraps the result. Afterwards CheckProcessedAction either rolls
 * back on a fault, or checks relationships, applies physical file changes with staged undo,
 * commits, and runs post methods and emails in a second transaction. Subclasses replace
 * GetResponse: conflict detection returns an in-memory result, and the ItemType-style controllers
 * build AML from the query string and return cachable metadata.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Web;
using System.Xml;

using System.Diagnostics;
using Aras.Common.Compression;
using ConflictDetectionService = Aras.IOME.ConflictDetection;
using ConflictDetectionServer = Aras.Server.Core.ConflictDetection;

using Aras.IOM;

namespace Aras.Server.Core
{
    #region SoapActionRequestController
    ///<summary>
    /// This class is facade class for classes IResponse, II, DB, Cache, Transaction, Utilities, Permissions
    ///</summary>
    class SoapActionRequestController : IInnovatorRequestController 
    {
        /// <summary>
        /// Per-request context through which every step reaches the database, logger, session,
        /// cache and transactions.
        /// </summary>
        internal CallContext CCO;

        internal SoapActionRequestController(CallContext context)
        {
            CCO = context;
        }

        /// <summary>
        /// The order is fixed: database, then session i18n, then authentication, then the response.
        /// When startup_catchp is false, exceptions propagate; otherwise they become fault
        /// responses. Connections close in every case.
        /// </summary>
        public IResponse ProcessRequest()
        {
            CCO.ContextII.WriteTrace("Enter", "Process Request");
            bool startup_catchp = CCO.Utilities.startup_catchp();
            try
            {
                CCO.DB.InitDataBase();
                I18nSessionContext.Init(CCO);
                PerformAuthentification();

                return GetResponse();
            }
            catch (InnovatorServerException ex)
            {
                if (!startup_catchp)
                {
                    throw;
                }
                return ProcessInnovatorServerException(ex);

            }
            catch (System.Exception ex)
            {
                if (!startup_catchp)
                {
                    throw;
                }
                return ProcessException(ex);
            }
            finally
            {
                //*** Close Databases and Cleanup
                CCO.DB.CloseDBConnections();
                CCO.ContextII.WriteTrace("Exit", "Process Request");
            }
        }
        /// <summary>
        /// Converts the server exception into a SOAP fault document, returned as an ordinary XML
        /// response.
        /// </summary>
        protected virtual IResponse ProcessInnovatorServerException(InnovatorServerException e)
        {
            var outDom = XML.CreateNewXMLDocument();
            e.ToSoapFault(outDom);
            return new XMLResponse(outDom);
        }
        protected virtual IResponse ProcessException(System.Exception e)
        {
            CCO.ContextII.WriteTrace("Exception", e.Message);
            var outDom = XML.CreateNewXMLDocument();
            XML.SetErrorMessage(outDom, e, null);
            return new XMLResponse(outDom);
        }
        /// <summary>
        /// Reads the action and request XML and runs them; the resulting document, faulted or not,
        /// is wrapped in an XMLResponse.
        /// </summary>
        protected virtual IResponse GetResponse()
        {
            string soapAction = GetSoapAction();
            XmlDocument requestDom = GetRequestXml();
            XmlDocument responseDom = ProcessSoapAction(soapAction, requestDom);
            return new XMLResponse(responseDom);
        }
        
        internal bool IsValidateUserAction()
        {
            string soapAction = GetSoapAction();
            return string.Equals(soapAction, "validateuser", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Stores the first validateuser response XML in the session and never overwrites it; other
        /// actions leave the session untouched.
        /// </summary>
        private void ProcessValidateUserAction(XmlNode response)
        {
            if (IsValidateUserAction() == false)
            {
                return;
            }

            if (CCO.SessionII["aras_validateUserXmlResult_sessionKey"] == null)
            {
                CCO.SessionII["aras_validateUserXmlResult_sessionKey"] = response.OuterXml;
            }
        }

        /// <summary>
        /// Authenticates with the AUTHUSER, AUTHPASSWORD and AUTHUSERTOKEN variables. For actions
        /// other than validateuser it then calls ValidateUser once per session and stores the
        /// output; a validateuser action is stored by ProcessValidateUserAction after it runs.
        /// </summary>
        protected virtual void PerformAuthentification()
        {
            AuthInfo.BaseAuthenticateInfo info;
            info = AuthInfo.Factory.CreateInfo(CCO.Utilities.HTTP_GETVAR("AUTHUSER"), CCO.Utilities.HTTP_GETVAR("AUTHPASSWORD"), CCO.Utilities.HTTP_GETVAR("AUTHUSERTOKEN"), CCO);

            AuthenticateUser(info);

            bool isValidateUserAction = IsValidateUserAction();
            if (CCO.SessionII["aras_validateUserXmlResult_sessionKey"] == null && isValidateUserAction == false)
            {
                XmlDocument validateUserIn = XML.CreateNewXMLDocument();
                XmlDocument validateUserOut = XML.CreateNewXMLDocument();
                CCO.Permissions.ValidateUser(validateUserIn, validateUserOut);

                CCO.SessionII["aras_validateUserXmlResult_sessionKey"] = validateUserOut.OuterXml;
            }
        }

        /// <summary>
        /// Enforcement is relaxed for validateuser, and for a session's first request (no stored
        /// previous action) unless that request is changeuserpassword. Example: a first applyitem
        /// finds lastAction null and is not enforced; a second request finds it set and is
        /// enforced.
        /// </summary>
        protected void AuthenticateUser(AuthInfo.BaseAuthenticateInfo authInfo)
        {
            bool changePassword = false;
            bool validateUser = false;
            bool likeValidateUser = false;
            string lastAction = (string)CCO.SessionII["aras_prevAuthenticatedSpecialSoapAction"];
            bool enforceAuthentication = true;

            string soapAction = this.GetSoapAction();

            if (string.IsNullOrEmpty(soapAction) == false)
            {
                soapAction = soapAction.ToUpperInvariant();
                if (string.CompareOrdinal(soapAction, "VALIDATEUSER") == 0)
                {
                    validateUser = true;
                }
                else if (string.CompareOrdinal(soapAction, "CHANGEUSERPASSWORD") == 0)
                {
                    changePassword = true;
                }
            }
            else
            {
                // An absent action is stored as an empty string, which still counts as a previous
                // action, because only null relaxes enforcement.
                soapAction = "";
            }

            // LIKEVALIDATEUSER equal to 1 passes the like-validate-user flag to Authenticate for
            // any action; it does not change enforcement.
            likeValidateUser = validateUser || string.Equals(CCO.Utilities.HTTP_GETVAR("LIKEVALIDATEUSER"), "1", StringComparison.OrdinalIgnoreCase);

            if (validateUser || lastAction == null && !changePassword)
            {
                enforceAuthentication = false;
            }

            CCO.Permissions.Authenticate(authInfo, enforceAuthentication, likeValidateUser, changePassword);

            // Password changes are not recorded, so a session whose first request is
            // changeuserpassword still has no previous action afterwards.
            if (!changePassword)
            {
                CCO.SessionII["aras_prevAuthenticatedSpecialSoapAction"] = soapAction;
            }
        }

        protected virtual string GetSoapAction()
        {
            return CCO.Utilities.HTTP_GETVAR("SOAPACTION");
        }

        /// <summary>
        /// GET requests carry the AML in the REQUESTDOM variable. Other methods read the body,
        /// rewinding the stream first so reading starts at the first byte.
        /// </summary>
        protected virtual XmlDocument GetRequestXml()
        {
          XmlDocument requestDom = XML.CreateNewXMLDocument();
          if (string.CompareOrdinal(CCO.Utilities.HTTP_GETVAR("REQUEST_METHOD"), "GET") == 0)
          {
            requestDom.LoadXml(CCO.Utilities.HTTP_GETVAR("REQUESTDOM"));
          }
          else
          {
            CCO.Request.InputStream.Position = 0;
            var compressionType = GetCompressionType();
            if (compressionType != CompressionType.none)
            {
                // Compressed bodies are decompressed and decoded as UTF-8 before parsing;
                // uncompressed bodies are parsed straight from the stream, and the XML parser
                // detects their encoding.
                string xml = Encoding.UTF8.GetString(Compressor.Decompress(CCO.Request.InputStream, compressionType));
                requestDom.LoadXml(xml);
            }
            else
            {
              requestDom.Load(CCO.Request.InputStream);
            }
          }
          return requestDom;
        }

        /// <summary>
        /// Returns none when the header is absent, gzip if the value contains gzip, deflate if it
        /// contains deflate, and gzip for any other non-empty value. It reads the current
        /// HttpContext rather than CCO.
        /// </summary>
        private static CompressionType GetCompressionType()
        {
          var result = CompressionType.gzip;
          string encoding = HttpContext.Current.Request.Headers["Content-Encoding"];
          if(string.IsNullOrEmpty(encoding))
          {
            result = CompressionType.none;
          }
          else if (encoding.Contains("gzip"))
          {
            result = CompressionType.gzip;
          }
          else if (encoding.Contains("deflate"))
          {
            result = CompressionType.deflate;
          }
          return result;
        }

        /// <summary>
        /// Runs the action in a transaction begun here. On an exception, transactions roll back
        /// only when startup_catchp is true, and the exception is rethrown either way. On success
        /// CheckProcessedAction commits or rolls back, then the validateuser result is cached. The
        /// merge lock is released in all cases.
        /// </summary>
        protected XmlDocument ProcessSoapAction(string soapAction, XmlDocument requestDom)
        {
            CCO.ContextII.WriteTrace("Enter", "ProcessSoapAction");
            bool startup_catchp = CCO.Utilities.startup_catchp();
            XmlDocument outDom = XML.CreateNewXMLDocument();
            CCO.DB.InnDatabase.BeginTransaction();

            try
            {
                try
                {
                    CCO.Logger.DebugLogSetup();
                    CCO.Logger.debuglog("soap_action", soapAction);
                    CCO.Logger.debuglog("requestDom", requestDom);
                    CCO.ContextII.WriteTrace("soap_action", soapAction);

                    CCO.Utilities.ApplySoapAction(soapAction, requestDom, outDom, true);
                    CCO.Cache.AddCacheMessage(outDom);
                }
                catch (InnovatorServerException)
                {
                    if (!startup_catchp)
                    { throw; }
                    CCO.Utilities.RollbackTransactions();
                    throw;
                }
                catch (System.Threading.ThreadAbortException)
                {
                    if (!startup_catchp)
                    { throw; }
                    CCO.Utilities.RollbackTransactions();
                    throw;
                }
                catch (System.Exception)
                {
                    if (!startup_catchp)
                    { throw; }
                    CCO.Utilities.RollbackTransactions();

                    throw;
                }

                this.CheckProcessedAction(outDom);

                ProcessValidateUserAction(outDom);
            }
            finally
            {
                /* IOM Dispatcher code */
                CCO.Transaction.UnlockMerge();
                CCO.ContextII.WriteTrace("Exit", "ProcessSoapAction");
            }

            return outDom;
        }

        /// <summary>
        /// Rolls back on a nonzero fault. Otherwise it checks relationships and applies file
        /// changes: a file fault rolls back, undoes the stages reached and replaces the response
        /// with a combined error, while success commits and confirms file deletions. Post methods
        /// and emails then run only if the response has no fault at all.
        /// </summary>
        private void CheckProcessedAction(XmlDocument responseDom)
        {
            if (XML.HasNonZeroFault(responseDom))
            {
                CCO.Utilities.RollbackTransactions();
            }
            else
            {
                //* all database stuff is done

                CCO.Transaction.TransactionCheckItemsRelationshipsInternal(responseDom);

            //* do physical files stuff
                var physical_files_outDom = XML.CreateNewXMLDocument();
                // The stage number is kept so that UnDoPhysicalFiles reverses only the stages that
                // were attempted.
                int phys_status = this.DoPhysicalFiles(physical_files_outDom);

                if (XML.HasAnyFault(physical_files_outDom))
                {
                    //* Physical File failed do physical files rollback
                    CCO.Utilities.RollbackTransactions();

                    //* already have a fault make a modified fault message

                    string database_error = XML.GetHumanReadableFaultMessage(physical_files_outDom);

                    // The undo reuses physical_files_outDom and resets it to OK first, so any
                    // fault found afterwards comes from the undo; the earlier message was saved in
                    // database_error before this call.
                    this.UnDoPhysicalFiles(phys_status, physical_files_outDom);

                    // The combined message names DoPhysicalFiles with its error and, only when the
                    // undo failed, Undo with its error.
                    if (XML.HasAnyFault(physical_files_outDom))
                    {
			           XML.SetErrorMessage(physical_files_outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("innovatorserver_main_dispatch_multipleErrors", "", "DoPhysicalFiles", database_error, "Undo", XML.GetHumanReadableFaultMessage(physical_files_outDom)));
                    }
                    else
                    {
			           XML.SetErrorMessage(physical_files_outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("innovatorserver_main_dispatch_multipleErrors", "", "DoPhysicalFiles", database_error, "", ""));
                    }

                  // The file fault replaces the whole response, so the client receives that fault
                  // and the post-method block below is skipped.
                  responseDom.LoadXml(physical_files_outDom.OuterXml);
                }
                else
                {
                    //* all is well do commit
                    CCO.DB.CommitTransactions();

                    //* now do intree stuff
                    CCO.DeleteItem.ConfirmDeleteFiles(ref physical_files_outDom);
                }
            }
      
            if (!XML.HasAnyFault(responseDom))
            {
                // For most of versions we do rollback in case of any fault(including "0-result fault")
                // But in MethodMaster cachefile implementation we have situation when we need to
                // proceed some operations that may throw faults, f.e. mail service errors
                if (CCO.Transaction.HasPostMethods() || CCO.Transaction.HasPromoteEmails() || CCO.Transaction.HasWorkflowEmails())
                {
                    // Post methods run after the main commit; a fresh transaction then wraps the
                    // promote and workflow emails and is committed.
                    CCO.Transaction.TransactionExecutePostMethods();
                    CCO.DB.InnDatabase.BeginTransaction();
                    CCO.Transaction.TransactionSendPromoteEmails();
                    CCO.Transaction.TransactionSendWorkflowEmails();
                    CCO.DB.CommitTransactions();
                }
            }
        }

        /// <summary>
        /// For howfar from 1 to 3, reverses stages in order: delete clones, restore renamed files,
        /// restore deleted files. Each step uses its own document; a fault is logged and copied
        /// into outDom, so a later step's fault overwrites an earlier one. Example: howfar 2 runs
        /// only the first two steps.
        /// </summary>
        private void UnDoPhysicalFiles(int howfar, XmlDocument outDom)
        {
            XmlDocument physical_files_outDom=null;
            XML.SetResultInternal(outDom, "OK");

            if (howfar >= 1)
            {
                physical_files_outDom = XML.CreateNewXMLDocument();
                CCO.ExportImport.DeleteClonedFiles(physical_files_outDom);
                if (XML.HasAnyFault(physical_files_outDom))
                {
                    CCO.Logger.debuglog("DeleteCloneFiles", physical_files_outDom);
                    outDom.LoadXml(physical_files_outDom.OuterXml);
                }
            }

            if (howfar >= 2)
            {
                physical_files_outDom = XML.CreateNewXMLDocument();
                CCO.ExportImport.RestoreRenamedFiles(physical_files_outDom);
                if (XML.HasAnyFault(physical_files_outDom))
                {
                    CCO.Logger.debuglog("RestoreRenamedFiles", physical_files_outDom);
                    outDom.LoadXml(physical_files_outDom.OuterXml);
                }
            }

            if (howfar >= 3)
            {
                physical_files_outDom = XML.CreateNewXMLDocument();
                CCO.DeleteItem.RestoreDeletedFiles(ref physical_files_outDom);
                if (XML.HasAnyFault(physical_files_outDom))
                {
                    CCO.Logger.debuglog("RestoreDeletedFiles", physical_files_outDom);
                    outDom.LoadXml(physical_files_outDom.OuterXml);
                }
            }
        }

        /// <summary>
        /// Clone, rename and delete run in that order on one document, stopping at a fault after
        /// clone or rename; the result, 1, 2 or 3, is the last stage run. A deletion fault still
        /// returns 3 and is caught by the caller's fault check.
        /// </summary>
        private int DoPhysicalFiles(XmlDocument outDom)
        {
            CCO.ExportImport.ClonePhysicalFiles(outDom);
            if (XML.HasAnyFault(outDom))
            {
                return 1;
            }

            CCO.ExportImport.RenamePhysicalFiles(outDom);
            if (XML.HasAnyFault(outDom))
            {
                return 2;
            }

            CCO.DeleteItem.DeletePhysicalFiles(ref outDom);
            return 3;
        }

    }
    #endregion //SoapActionRequestController

    /// <summary>
    /// Authenticates without the validate-user session step, loads the configuration AML into an
    /// item, checks it against the given rules and returns the results as an object response.
    /// </summary>
    class ConflictDetectionServiceRequestController : SoapActionRequestController
    {
        private readonly IList<ConflictDetectionService.ServiceConflictDetectionRule> _rules;
        private readonly XmlElement _configurationElement;

        internal ConflictDetectionServiceRequestController(CallContext callContext, XmlElement configurationElement, IList<ConflictDetectionService.ServiceConflictDetectionRule> rules) 
			: base(callContext)
        {
            _configurationElement = configurationElement;
            _rules = rules;
        }

        /// <summary>
        /// Both exception hooks wrap and rethrow, so even with startup_catchp true the caller gets
        /// an exception, with the original as InnerException, instead of fault XML.
        /// </summary>
        protected override IResponse ProcessInnovatorServerException(InnovatorServerException e)
        {
            throw new Exception("Rethrow exception, look at inner exception", e);
        }

        protected override IResponse ProcessException(Exception e)
        {
            throw new Exception("Rethrow exception, look at inner exception", e);
        }

        protected override IResponse GetResponse()
        {
            // Authenticate
            AuthInfo.BaseAuthenticateInfo info;
            info = AuthInfo.Factory.CreateInfo(CCO.Utilities.HTTP_GETVAR("AUTHUSER"), CCO.Utilities.HTTP_GETVAR("AUTHPASSWORD"), CCO.Utilities.HTTP_GETVAR("AUTHUSERTOKEN"), CCO);
            AuthenticateUser(info);

            // Check for conflicts
            var conflictsDetector = new ConflictDetectionServer.ConflictDetectionLocalService();
            var item = IomFactory.CreateInnovator(new IOMConnection(CCO)).newItem();
            item.loadAML(_configurationElement.OuterXml);
            var detectionResult = conflictsDetector.CheckForConflicts(item, _rules);
            
            return new ObjectResponse(new List<ConflictDetectionService.ConflictDetectionResult>(detectionResult));
        }
    }

    /// <summary>
    /// Base for metadata controllers: ItemType by default, while subclasses change Type, the SOAP
    /// action and the AML built. IfGetItem chooses between querying one item and returning cached
    /// metadata for Type.
    /// </summary>
    class ItemTypeRequestController : SoapActionRequestController
    {
        private const string ItemTypeName = "ItemType";

        internal bool IfGetItem;
        internal string SoapAction;
        internal string Type = ItemTypeName;

        internal ItemTypeRequestController(CallContext callContext, bool ifGetItem) : this(callContext, ifGetItem, "getitemtypeforclient")
        {
        }

        internal ItemTypeRequestController(CallContext callContext, bool ifGetItem, string soapAction) : base(callContext)
        {
            IfGetItem = ifGetItem;
            SoapAction = soapAction;
        }

        /// <summary>
        /// When IfGetItem is set, runs the built query and returns it cachable for maxAge;
        /// otherwise returns cached metadata with max-age 0.
        /// </summary>
        protected override IResponse GetResponse()
        {
            XmlDocument responseDom = null;

            PerformAuthentification();
            if (this.IfGetItem)
            {
                XmlDocument requestDom = CCO.Utilities.CreateXMLDocument();
                requestDom.LoadXml(this.BuildRequestDom());
                responseDom = ProcessSoapAction(this.SoapAction, requestDom);

                int maxAge = 31104000; // 360 days
                if (this.Type == ItemTypeName)
                {
                    // For ItemType only, a result item with this attribute equal to 1 turns
                    // caching off, and the attribute is removed before the document is sent.
                    var selectItem = (XmlElement)responseDom.SelectSingleNode(Item.XPathResult + "/Item");
                    if (selectItem != null && selectItem.GetAttribute("hack_for_different_identities_in_session_and_db") == "1")
                    {
                        maxAge = 0;
                        selectItem.RemoveAttribute("hack_for_different_identities_in_session_and_db");
                    }
                }    

                return new MetadataCachableResponse(responseDom, maxAge);
            }
            else
            {
                responseDom = GetItemsMetadata();
                return new MetadataCachableResponse(responseDom, 0);
            }
        }

        protected override void PerformAuthentification()
        {
            AuthInfo.BaseAuthenticateInfo info = null;

            // The user and pass query parameters are used, with no token, only when both are
            // non-empty; otherwise the AUTH variables are used as in the base. The
            // non-short-circuit | gives the same result as ||.
            if (!(string.IsNullOrEmpty(CCO.Request.QueryString["user"]) | string.IsNullOrEmpty(CCO.Request.QueryString["pass"])))
            {
                info = AuthInfo.Factory.CreateInfo(CCO.Request.QueryString["user"], CCO.Request.QueryString["pass"], null, CCO);
            }
            else
            {
                info = AuthInfo.Factory.CreateInfo(CCO.Utilities.HTTP_GETVAR("AUTHUSER"), CCO.Utilities.HTTP_GETVAR("AUTHPASSWORD"), CCO.Utilities.HTTP_GETVAR("AUTHUSERTOKEN"), CCO);
            }

            AuthenticateUser(info);
        }

        /// <summary>
        /// Default query: an Item of Type by name when name is non-empty, otherwise by id, with
        /// values XML-escaped. Unlike the subclasses, it adds no AML wrapper or action attribute.
        /// </summary>
        protected virtual string BuildRequestDom()
        {
            string request = "<Item type='" + this.Type + "'>";
            string name = CCO.Request.QueryString["name"];
            if (!string.IsNullOrEmpty(name))
            {
                request += "<name>" + System.Security.SecurityElement.Escape(name) + "</name>";
            }
            else
            {
                request += "<id>" + System.Security.SecurityElement.Escape(CCO.Request.QueryString["id"]) + "</id>";
            }
            return request += "</Item>";
        }

        protected virtual XmlDocument GetItemsMetadata()
        {
            var outDom = XML.CreateNewXMLDocument();
            // The cached metadata string for Type becomes the text of a Result element inside the
            // element returned by MakeBordersImplementation.
            XmlElement border = XML.MakeBordersImplementation(outDom);

            XmlElement result = (XmlElement)border.AppendChild(outDom.CreateElement("Result"));
            result.InnerText = CCO.Cache.GetItemsMetadataFromCache(Type);

            return outDom;
        }
    }

    /// <summary>
    /// Uses getformfordisplay with the inherited name-or-id query.
    /// </summary>
    class FormRequestController : ItemTypeRequestController
    {
        internal FormRequestController(CallContext callContext, bool ifGetForm) : base (callContext, ifGetForm, "getformfordisplay")
        {
            this.Type = "Form";
        }
    }

    /// <summary>
    /// Queries an Identity by id only; the name parameter is ignored.
    /// </summary>
    class IdentityRequestController : ItemTypeRequestController
    {
        internal IdentityRequestController(CallContext callContext, bool IfGetIdentity) : base (callContext, IfGetIdentity, "applyaml")
        {
            this.Type = "Identity";
        }

        protected override string BuildRequestDom()
        {
            string id = "<AML><Item type='" + this.Type + "' action='get'>";
            id += "<id>" + System.Security.SecurityElement.Escape(CCO.Request.QueryString["id"]) + "</id>";
            return id + "</Item></AML>";
        }
    }
}
