/*
 * Holds work that a server transaction defers until later and runs it on request: post-methods
 * queued per item, promote emails keyed by state, transition and item, ready-made workflow emails,
 * relationship occurrence checks and default-permission checks. Callers register work through the
 * Add methods and then call the Execute, Send and Check methods. TransactionExecutePostMethods
 * drains the post-method queue and applies each item in its own database transaction. After each
 * success it reloads the item and registers promote emails for it, which
 * TransactionSendPromoteEmails later resolves into recipients and sends.
 * TransactionCheckItemsRelationshipsInternal enforces relationship counts and then checks default
 * permissions, throwing on the first rule broken.
 */
namespace Aras.Server.Core
{
    using System;
    using System.Collections.Generic;
    using System.Text.RegularExpressions;
    using System.Xml;
    using Aras.IOME;
    using Aras.VisualBasic.CompilerServices;

    /// <summary>
    ///     Class that manages server transacition events such as Post Method calls
    ///     and Promote Emails.
    /// </summary>
    public class Transaction : CCProxy, ITransaction
    {
        /// <summary>
        /// Splits a promote-email key of the form "stateId:transitionId:itemId" into three groups;
        /// only the first two are read. For "S1::A" the second group is empty, which is the case
        /// the transition test below relies on.
        /// </summary>
        private static readonly Regex RegEx
            = new Regex("(.*):(.*):(.*)", RegexOptions.Compiled);

        /// <summary>
        /// FIFO queue of items whose method runs later; TransactionExecutePostMethods consumes it,
        /// and HasPostMethods reports whether it holds anything.
        /// </summary>
        readonly Queue<TransactionItem> _transactionPostMethodsQueue
            = new Queue<TransactionItem>();

        // key - state id + transition id + item id, value - item xml DOM
        private Dictionary<string, XmlNode> _transactionPromoteEmailsDict;

        // Key - RelationshipType name, value - list of source ids
        readonly Dictionary<string, List<string>> _transactionRelsToCheckDict
            = new Dictionary<string, List<string>>();

        // Key - sourceId + <ItemType.Name>, value - sum of 1 - isDefault 0 - !isDefault
        readonly Dictionary<string, short> _transactionPermissionsToCheckDict
            = new Dictionary<string, short>();

        /// <summary>
        /// Already-resolved emails (identity, subject, bodies, sender), sent in insertion order and
        /// then cleared by TransactionSendWorkflowEmails; duplicates are kept.
        /// </summary>
        readonly List<WorkflowEmail> _workflowEmailsList
            = new List<WorkflowEmail>();

        /// <summary>
        /// Merge synchronization manager owned by this transaction; LockMergeForKey and UnlockMerge
        /// only delegate to it.
        /// </summary>
        readonly MergeSynchronizationMgr _mergeSynchMgr;

        /// <summary>
        /// Internal, so only code in this assembly creates transactions; the call context goes to
        /// the base proxy before the merge manager is built with this instance as owner.
        /// </summary>
        internal Transaction(CallContext callContext)
            : base(callContext)
        {
            _mergeSynchMgr = new MergeSynchronizationMgr(this);
        }

        /// <summary>
        /// Explicit interface member that forwards unchanged to the internal registration, so
        /// interface callers get the same true or false result.
        /// </summary>
        bool ITransaction.TransactionAddPromoteEmail(
            string stateId, string transactionId, string reqXml)
        {
            return TransactionAddPromoteEmailInternal(
                stateId, transactionId, reqXml);
        }

        /// <summary>
        /// Explicit interface member for callers that already hold the item element; it queues it
        /// without pulling it out of a request document.
        /// </summary>
        void ITransaction.TransactionAddPostMethod(
            XmlElement item, string action, string newStateId, string transitionId)
        {
            TransactionAddPostMethod(item, action, newStateId, transitionId);
        }

        /// <summary>
        /// Lock and unlock are separate calls with no scope object, so every LockMergeForKey must
        /// be paired with UnlockMerge by the caller.
        /// </summary>
        internal void LockMergeForKey(string key)
        {
            _mergeSynchMgr.Lock(key);
        }

        internal void UnlockMerge()
        {
            _mergeSynchMgr.Unlock();
        }

        /// <summary>
        /// Document-based variant: the request item element is taken out of itemDom first and then
        /// queued through the element overload.
        /// </summary>
        internal void TransactionAddPostMethodInternal(
            XmlDocument itemDom, string action, string newStateId, string transitionId)
        {
            XmlElement item = this.CCO.XML.GetNotNullRequestItem(itemDom);
            TransactionAddPostMethod(item, action, newStateId, transitionId);
        }

        /// <summary>
        /// TransactionItem keeps a reference to the element, not a copy, so changes made to it
        /// before the queue is drained are seen when it is imported for execution.
        /// </summary>
        internal void TransactionAddPostMethod(
            XmlElement item, string action, string newStateId, string transitionId)
        {
            this._transactionPostMethodsQueue.Enqueue(
                new TransactionItem(item, action, newStateId, transitionId));
        }

        /// <summary>
        /// Returns false only when fetching the item faults; otherwise returns true, including when
        /// no email is needed. Email is needed when the transition has at least one Transition
        /// EMail row, or, failing that, when the cached state info reports HasEmail.
        /// </summary>
        internal bool TransactionAddPromoteEmailInternal(
            string stateId, string transactionId, string reqXml)
        {
            // Created lazily. Once it exists, even empty, HasPromoteEmails is true and
            // TransactionSendPromoteEmails will walk it, so any call here marks the transaction as
            // having promote emails.
            if (this._transactionPromoteEmailsDict == null)
            {
                this._transactionPromoteEmailsDict = new Dictionary<string, XmlNode>();
            }

            bool needGetEmail = false;
            // The transition is checked first with a direct SQL lookup; a single row is enough,
            // and it makes the state lookup below unnecessary.
            if (!string.IsNullOrEmpty(transactionId))
            {
                ItemTypeInfo lcTransitionEmailItemType
                    = this.CCO.Cache.GetItemTypeFromCache(
                        CriteriaType.Name, "Transition EMail");
                // The table name comes from the cached "Transition EMail" ItemType, and the
                // transition id is bound as the @id parameter rather than placed into the text.
                string selectCommand = "SELECT id \r\n"
                    + "FROM   " + this.InnDatabase.GetTableName(
                        lcTransitionEmailItemType) + "\r\n"
                    + "WHERE  source_id = @id ";
                InnovatorDBCommandParameterCollection parameters
                    = new InnovatorDBCommandParameterCollection();
                parameters.Add("@id", InnovatorDataType.item_, transactionId);
                InnovatorDataSet rs
                    = InnDatabase.ExecuteSelectCommand(selectCommand, parameters);
                if (!rs.Eof)
                {
                    needGetEmail = true;
                }
            }
            // The state cache is consulted only if the transition did not already call for email
            // and a state id was given.
            if (!string.IsNullOrEmpty(stateId) && !needGetEmail)
            {
                LCSInfo lcStateInfo = this.CCO.Cache.GetLCSFromCache_New(stateId);
                if (lcStateInfo.HasEmail)
                {
                    needGetEmail = true;
                }
            }
            // With neither source needing email, nothing is added and the method still reports
            // success.
            if (needGetEmail)
            {
                XmlDocument reqXmlDoc = this.CreateXMLDocument();
                XmlDocument emailXmlDoc = this.CreateXMLDocument();

                // reqXml must be well-formed or LoadXml throws. The request is run as a get, so
                // the stored elements are the item's current data, used later for template
                // substitution.
                reqXmlDoc.LoadXml(reqXml);
                this.CCO.GetItem.GetItemInternal(reqXmlDoc, emailXmlDoc);
                // A faulted get leaves the dictionary as it was (possibly new and empty) and
                // reports false.
                if (XML.HasAnyFault(emailXmlDoc))
                {
                    return false;
                }

                // Result/Item under a SOAP Envelope and Body, accepting either the SOAP envelope
                // namespace or no namespace.
                XmlNodeList emailItems
                    = emailXmlDoc.SelectNodes(
                        "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
                for (int i = 0; i <= emailItems.Count - 1; i++)
                {
                    XmlElement emailItem = (XmlElement)emailItems[i];
                    // Key example: state "S1", transition null and item id "A" give "S1::A", since
                    // concatenating null adds nothing. Registering the same state, transition and
                    // item again overwrites the element, so each item is emailed once per state
                    // and transition pair.
                    this._transactionPromoteEmailsDict[
                        stateId + ":" + transactionId + ":" + emailItem.GetAttribute("id")]
                        = emailItem;
                }
            }
            return true;
        }

        /// <summary>
        /// The parameter is a WorkflowEmail object despite its name; it is appended as is.
        /// </summary>
        internal void AddWorkflowEmail(WorkflowEmail emailPropsDict)
        {
            this._workflowEmailsList.Add(emailPropsDict);
        }

        /// <summary>
        /// Since &amp;&amp; binds tighter than ||, the skip rule reads: both occurrence limits
        /// null, or either the source id or the relationship type's Source_id empty. sourceId is
        /// passed by ref but only read.
        /// </summary>
        internal void TransactionAddRelToCheckIfNeed(
            RelationshipTypeInfo reltype, ref string sourceId)
        {
            // nothing to check
            if (reltype.Min_occursIsNull && reltype.Max_occursIsNull ||
                (string.IsNullOrEmpty(sourceId) || string.IsNullOrEmpty(reltype.Source_id)))
            {
                return;
            }

            // Source ids are grouped under the relationship type name, so the later check runs one
            // set of count queries per type.
            Utilities.AddValueToListDictionary(
                this._transactionRelsToCheckDict, reltype.Name, sourceId);
        }

        /// <summary>
        /// Keeps a running tally per "sourceId:ItemTypeName" key. The first call stores isDefault
        /// parsed as a short; later calls add 1 for exactly "1" and subtract 1 for anything else.
        /// Example: "1", "1", then "0" gives 1, 2, 1. Only keys whose final tally is above zero are
        /// checked against the database.
        /// </summary>
        internal void TransactionAddPermissionToCheckInternal(
            string sourceId, string isDefault)
        {
            // sourceId is resolved as an ItemType id; the ItemType's Name is part of the key, e.g.
            // source "X" of ItemType "Part" gives "X:Part".
            ItemTypeInfo itemTypeInfo = this.CCO.Cache.GetItemTypeFromCache(
                CriteriaType.Id, sourceId);
            string key = sourceId + ":" + itemTypeInfo.Name;
            short checkValue = 0;
            if (!this._transactionPermissionsToCheckDict.TryGetValue(
                key, out checkValue))
            {
                // Only the first value for a key is parsed, so it must be numeric text; later
                // values are compared to "1" as strings.
                checkValue = Conversions.ToShort(isDefault);
            }
            else if (string.Equals("1", isDefault, StringComparison.Ordinal))
            {
                checkValue = (short)(checkValue + 1);
            }
            else
            {
                // Ordinal comparison means "true", " 1" or an empty string all count as not
                // default and lower the tally.
                checkValue = (short)(checkValue - 1);
            }
            // Written back every time, so a tally can go below zero; the permission check ignores
            // zero and negative tallies.
            this._transactionPermissionsToCheckDict[key] = checkValue;
        }

        internal bool HasPostMethods()
        {
            // True while at least one post-method is still queued.
            return this._transactionPostMethodsQueue.Count > 0;
        }

        /// <summary>
        /// Applies each queued item in its own database transaction. A faulting item is rolled back
        /// and flagged while the loop goes on; a successful one is committed, reloaded and
        /// registered for promote emails with its new state and transition. Once the queue is
        /// empty, any flagged fault rolls back and throws with the fault text read from resultXml.
        /// </summary>
        public void TransactionExecutePostMethods()
        {
            if (!HasPostMethods())
            {
                return;
            }

            string newStateId = null;
            string transitionId = null;

            // resultXml is one document reused as the apply output for every item, and it is what
            // the final fault message is read from.
            XmlDocument resultXml = this.CreateXMLDocument();
            bool hasFault = false;

            resultXml.LoadXml("<Item />");
            // A database is taken from GetDatabase and assigned to CCO.DB before the loop starts
            // any per-item transaction.
            CCO.DB.InnDatabase = CCO.DB.GetDatabase();

            // Count is tested again on every pass, so items added to the queue while the loop runs
            // are processed in the same call.
            while (_transactionPostMethodsQueue.Count > 0)
            {
                TransactionItem transactionItems
                    = _transactionPostMethodsQueue.Dequeue();
                XmlElement itemToProcess = transactionItems.Item;
                // Entries with a null item are dequeued and dropped without any database work.
                if (itemToProcess != null)
                {
                    XmlDocument transactionitemXmlDoc = this.CreateXMLDocument();
                    // ImportNode with deep=true puts a copy of the queued element into a fresh
                    // document, so setting the action below does not touch the queued element.
                    itemToProcess = (XmlElement)transactionitemXmlDoc.AppendChild(
                        transactionitemXmlDoc.ImportNode(itemToProcess, true));
                    itemToProcess.SetAttribute("action", transactionItems.Action);

                    // One transaction per item: rolling back a faulted item undoes only that
                    // item's apply, and items already committed in earlier passes are not reopened
                    // here.
                    InnDatabase.BeginTransaction();
                    this.CCO.ApplyItem.ApplyMethodInternal(
                        transactionitemXmlDoc, resultXml);
                    // A fault is recognized by a Fault element under the SOAP Envelope and Body of
                    // the apply result.
                    if (resultXml.SelectSingleNode(
                        "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Fault' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]")
                        != null)
                    {
                        InnDatabase.RollbackTransaction();
                        // The loop continues after a fault; the single exception is raised only
                        // after every queued item has had its turn.
                        hasFault = true;
                    }
                    else
                    {
                        // Committed before the reload so the get below reads the item as stored.
                        InnDatabase.CommitTransaction();

                        //for send Emails for promote event
                        newStateId = transactionItems.NewStateId;
                        // Remembered per item and passed straight into the promote-email
                        // registration below.
                        transitionId = transactionItems.TransitionId;
                        // Reloads the item by its type and id into the same per-item document,
                        // replacing the request that was just applied.
                        GetSingleItemInternal(
                            itemToProcess.GetAttribute("type"),
                            itemToProcess.GetAttribute("id"),
                            transactionitemXmlDoc);
                        if (XML.HasAnyFault(transactionitemXmlDoc))
                        {
                            // A failed reload rolls back and throws with the fault text; the
                            // message uses the element's "ItemType" attribute while the reload
                            // used "type".
                            this.CCO.Utilities.RollbackTransactionsAndThrowException(
                                "GetItem(" + itemToProcess.GetAttribute("ItemType") + "("
                                + itemToProcess.GetAttribute("id") + ") failed ("
                                + XML.GetHumanReadableFaultMessage(transactionitemXmlDoc)
                                + ")");
                            // Ends processing; any items still queued stay in the queue.
                            return;
                        }

                        // The reloaded response item is what gets registered, so email templates
                        // see the committed property values.
                        itemToProcess = this.CCO.XML.GetNotNullResponseItem(
                            transactionitemXmlDoc);
                        // The true or false result is ignored here; a faulted email lookup does
                        // not stop the remaining post-methods.
                        TransactionAddPromoteEmailInternal(
                            newStateId, transitionId, itemToProcess.OuterXml);
                    }
                }
            }
            // Raised once, after the whole queue has been drained, with the fault text found in
            // resultXml.
            if (hasFault)
            {
                this.CCO.Utilities.RollbackTransactionsAndThrowException(
                    XML.GetHumanReadableFaultMessage(resultXml));
            }
        }

        internal bool HasPromoteEmails()
        {
            // Tests for existence, not for entries: the dictionary can be non-null yet empty after
            // a registration that found no email.
            return this._transactionPromoteEmailsDict != null;
        }

        /// <summary>
        /// For each key, Transition EMail definitions for the transition are processed when a
        /// transition id exists, and then State EMail definitions for the state are always
        /// processed. Matching definitions have their templates filled from the stored item, and
        /// one email is sent per distribution row. Faulted lookups skip that step quietly. The
        /// dictionary is set to null at the end.
        /// </summary>
        public void TransactionSendPromoteEmails()
        {
            if (this._transactionPromoteEmailsDict == null)
            {
                return;
            }

            {
                // These four documents are reused for every key and definition; each LoadXml
                // replaces the request, and each get writes its response into emailXmlDoc or
                // userXmlDoc.
                XmlDocument lcEmailXmlDoc = this.CreateXMLDocument();
                XmlDocument emailXmlDoc = this.CreateXMLDocument();
                XmlDocument identityXmlDoc = this.CreateXMLDocument();
                XmlDocument userXmlDoc = this.CreateXMLDocument();
                // These strings outlive each iteration, but every send path assigns them again
                // before sending, so values from one email do not leak into another.
                string identityName = null;
                string identityId = null;
                string subject = null;
                string bodyPlain = null;
                string bodyHtml = null;
                string fromUser = null;
                foreach (string transactionKey in this._transactionPromoteEmailsDict.Keys)
                {
                    string key = transactionKey;
                    // Keys made by the registration always contain two colons, so the pattern
                    // matches and the first match exists.
                    var matches = RegEx.Matches(key);
                    Match m = matches[0];
                    string stateId = m.Groups[1].Value;
                    string lcTransitionId = m.Groups[2].Value;
                    // An empty transition group means the item was registered with no transition,
                    // so only state emails apply.
                    if (lcTransitionId.Length > 0)
                    {
                        // related_id is selected so the email definition comes back as a nested
                        // Item, which the test on related_id/Item relies on.
                        lcEmailXmlDoc.LoadXml(
                            "<Item type='Transition EMail' select='related_id, of_itemtype'>"
                            + "<source_id>" + lcTransitionId + "</source_id></Item>");
                        this.GetItemInternal(lcEmailXmlDoc, emailXmlDoc);
                        // A faulted lookup skips transition emails for this key; state emails
                        // still run.
                        if (!XML.HasAnyFault(emailXmlDoc))
                        {
                            XmlNodeList condEmails = emailXmlDoc.SelectNodes(
                                "/*[local-name()='Envelope' and (namespace-uri()='" +
                                "http://schemas.xmlsoap.org/soap/envelope/" +
                                "' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='" +
                                "http://schemas.xmlsoap.org/soap/envelope/" +
                                "' or namespace-uri()='')]/Result/Item[@type='Transition EMail']");
                            if (condEmails.Count > 0)
                            {
                                // The stored item element: its typeId attribute filters
                                // definitions, and it is the context for template substitution and
                                // built-in identity resolution.
                                XmlElement lcProps = (XmlElement)this
                                    ._transactionPromoteEmailsDict[key];
                                // Each matching definition produces its own set of emails.
                                foreach (XmlElement condEmailProps in condEmails)
                                {
                                    XmlElement emailPropsDict = condEmailProps;
                                    // Definitions whose related_id did not come back as a nested
                                    // Item are skipped.
                                    if (emailPropsDict.SelectSingleNode(
                                        "related_id/Item") != null)
                                    {
                                        string itemTypeId = this.GetItemProperty(
                                            emailPropsDict, "of_itemtype");
                                        // An empty of_itemtype makes the definition apply to any
                                        // ItemType; otherwise it must match the item's typeId
                                        // exactly (ordinal).
                                        if (string.IsNullOrEmpty(itemTypeId) ||
                                            string.Equals(itemTypeId,
                                                lcProps.GetAttribute("typeId"), StringComparison.Ordinal))
                                        {
                                            subject = this.GetItemProperty(
                                                emailPropsDict, "related_id/Item/subject");
                                            bodyPlain = this.GetItemProperty(
                                                emailPropsDict,
                                                "related_id/Item/body_plain");
                                            bodyHtml = this.GetItemProperty(
                                                emailPropsDict, "related_id/Item/body_html");

                                            // fromUser must be login name
                                            fromUser = this.GetItemProperty(
                                                emailPropsDict, "related_id/Item/from_user");
                                            // from_user holds a User id, which is turned into that
                                            // user's login_name with a get. If the get faults,
                                            // fromUser keeps the raw id.
                                            identityXmlDoc.LoadXml(
                                                "<Item type='User' action='get' select='login_name'>"
                                                + "<id>" + fromUser + "</id></Item>");
                                            this.GetItemInternal(
                                                identityXmlDoc, userXmlDoc);
                                            if (!XML.HasAnyFault(userXmlDoc))
                                            {
                                                fromUser = userXmlDoc.SelectSingleNode(
                                                    "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item/login_name").InnerText;
                                            }

                                            // Each template is substituted with the stored item as
                                            // the "Item" context; null or empty templates are
                                            // passed on unchanged.
                                            if (!string.IsNullOrEmpty(subject))
                                            {
                                                subject = this.CCO.Transformation.Substitution(
                                                    subject, true, "Item", lcProps);
                                            }
                                            if (!string.IsNullOrEmpty(bodyPlain))
                                            {
                                                bodyPlain = this.CCO.Transformation.Substitution(
                                                    bodyPlain, true, "Item", lcProps);
                                            }
                                            if (!string.IsNullOrEmpty(bodyHtml))
                                            {
                                                bodyHtml = this.CCO.Transformation.Substitution(
                                                    bodyHtml, true, "Item", lcProps);
                                            }

                                            // The definition's own id is the source_id of its
                                            // distribution rows.
                                            string transitionDistributionsLcEmailId =
                                                this.GetItemProperty(emailPropsDict, "id");
                                            // userXmlDoc is reused as the request here, and the
                                            // response overwrites emailXmlDoc.
                                            userXmlDoc.LoadXml(
                                                "<Item type='Transition Distribution' select='related_id'>"
                                                + "<source_id>" +
                                                transitionDistributionsLcEmailId +
                                                "</source_id></Item>");
                                            this.GetItemInternal(
                                                userXmlDoc, emailXmlDoc);
                                            // A faulted distribution lookup means no email for
                                            // this definition, and the loop moves on.
                                            if (!XML.HasAnyFault(emailXmlDoc))
                                            {
                                                XmlNodeList transitionDistributionList
                                                    = emailXmlDoc.SelectNodes(
                                                        "/*[local-name()='Envelope' and (namespace-uri()='" +
                                                        "http://schemas.xmlsoap.org/soap/envelope/" +
                                                        "' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='" +
                                                        "http://schemas.xmlsoap.org/soap/envelope/" +
                                                        "' or namespace-uri()='')]/Result/Item[@type='Transition Distribution']"
                                                    );
                                                XmlElement transitionDistribution = null;
                                                // One send per distribution row, each using that
                                                // row's identity and the same subject, bodies and
                                                // sender.
                                                foreach (XmlElement currentTransDistribution in
                                                    transitionDistributionList)
                                                {
                                                    XmlElement eDt = currentTransDistribution;
                                                    transitionDistribution = eDt;
                                                    // Taken from the nested related Item; used as the
                                                    // recipient unless it is one of the built-in
                                                    // identities below.
                                                    identityName = this.GetItemProperty(
                                                        transitionDistribution,
                                                        "related_id/Item/name");
                                                    identityId = this.GetItemProperty(
                                                        transitionDistribution, "related_id/Item/id");

                                                    //** handle on-the-fly named built-in identities: Creator, Owner, Manager
                                                    if (string.Equals(
                                                        identityId, SysIdentities.Creator, StringComparison.Ordinal) ||
                                                        string.Equals(
                                                            identityId, SysIdentities.Owner, StringComparison.Ordinal) ||
                                                        string.Equals(
                                                            identityId, SysIdentities.Manager, StringComparison.Ordinal))
                                                    {
                                                        // For the Creator, Owner and Manager system identity
                                                        // ids, the recipient is resolved from the stored
                                                        // item by GetSystemIdentity instead of using the
                                                        // identity's own name.
                                                        identityName =
                                                            this.CCO.Utilities.GetSystemIdentity(
                                                                identityName, lcProps);
                                                    }

                                                    //** end of handle on-the-fly named built-in identities processing
                                                    this.CCO.Email.SendEmailToIdentityInternal(
                                                        identityName, subject, bodyPlain, bodyHtml,
                                                        fromUser);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    // Runs for every key whether or not transition emails were sent, so an item
                    // can receive both transition and state emails.
                    lcEmailXmlDoc.LoadXml(
                        "<Item type='State EMail' select='related_id, of_itemtype'>"
                        + "<source_id>" + stateId + "</source_id></Item>");
                    this.GetItemInternal(lcEmailXmlDoc, emailXmlDoc);
                    // A faulted lookup skips state emails for this key only.
                    if (!XML.HasAnyFault(emailXmlDoc))
                    {
                        XmlNodeList condEmails = emailXmlDoc.SelectNodes(
                            "/*[local-name()='Envelope' and (namespace-uri()='" +
                            "http://schemas.xmlsoap.org/soap/envelope/" +
                            "' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='" +
                            "http://schemas.xmlsoap.org/soap/envelope/" +
                            "' or namespace-uri()='')]/Result/Item[@type='State EMail']");
                        // Same steps as the transition branch, using State EMail definitions and
                        // State Distribution rows.
                        if (condEmails.Count > 0)
                        {
                            XmlElement lcProps = (XmlElement)this
                                ._transactionPromoteEmailsDict[key];
                            foreach (XmlElement condEmailProps in condEmails)
                            {
                                XmlElement emailPropsDict = condEmailProps;
                                // As above, only definitions whose related_id came back as a
                                // nested Item are used.
                                if (emailPropsDict.SelectSingleNode("related_id/Item") != null)
                                {
                                    string itemTypeId = this.GetItemProperty(
                                        emailPropsDict, "of_itemtype");
                                    // An empty of_itemtype applies to every ItemType; otherwise it
                                    // must match the stored item's typeId.
                                    if (string.IsNullOrEmpty(itemTypeId) ||
                                        string.Equals(
                                            itemTypeId, lcProps.GetAttribute("typeId"),
                                            StringComparison.Ordinal))
                                    {
                                        subject = this.GetItemProperty(
                                            emailPropsDict, "related_id/Item/subject");
                                        bodyPlain = this.GetItemProperty(
                                            emailPropsDict, "related_id/Item/body_plain");
                                        bodyHtml = this.GetItemProperty(
                                            emailPropsDict, "related_id/Item/body_html");

                                        // fromUser must be login name
                                        fromUser = this.GetItemProperty(
                                            emailPropsDict, "related_id/Item/from_user");
                                        // The sender's User id is turned into a login name; on a
                                        // fault the id itself is kept as the sender.
                                        identityXmlDoc.LoadXml(
                                            "<Item type='User' action='get' select='login_name'>"
                                            + "<id>" + fromUser + "</id></Item>");
                                        this.GetItemInternal(
                                            identityXmlDoc, userXmlDoc);
                                        if (!XML.HasAnyFault(userXmlDoc))
                                        {
                                            fromUser = userXmlDoc.SelectSingleNode(
                                                "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item/login_name").InnerText;
                                        }

                                        // Substitution uses the stored item as the "Item" context;
                                        // null or empty templates are left as they are.
                                        if (!string.IsNullOrEmpty(subject))
                                        {
                                            subject = this.CCO.Transformation.Substitution(
                                                subject, true, "Item", lcProps);
                                        }
                                        if (!string.IsNullOrEmpty(bodyPlain))
                                        {
                                            bodyPlain = this.CCO.Transformation.Substitution(
                                                bodyPlain, true, "Item", lcProps);
                                        }
                                        if (!string.IsNullOrEmpty(bodyHtml))
                                        {
                                            bodyHtml = this.CCO.Transformation.Substitution(
                                                bodyHtml, true, "Item", lcProps);
                                        }

                                        // The State EMail definition's id selects its State
                                        // Distribution rows.
                                        string stateDistributionsLcEmailId = this.GetItemProperty(
                                            emailPropsDict, "id");
                                        userXmlDoc.LoadXml(
                                            "<Item type='State Distribution' select='related_id'>"
                                            + "<source_id>" + stateDistributionsLcEmailId +
                                            "</source_id></Item>");
                                        this.GetItemInternal(
                                            userXmlDoc, emailXmlDoc);
                                        if (!XML.HasAnyFault(emailXmlDoc))
                                        {
                                            XmlNodeList stateDistributionList
                                                = emailXmlDoc.SelectNodes(
                                                    "/*[local-name()='Envelope' and (namespace-uri()='" +
                                                    "http://schemas.xmlsoap.org/soap/envelope/" +
                                                    "' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='" +
                                                    "http://schemas.xmlsoap.org/soap/envelope/" +
                                                    "' or namespace-uri()='')]/Result/Item[@type='State Distribution']");
                                            XmlElement stateDistribution = null;
                                            // One send per State Distribution row.
                                            foreach (XmlElement currentStateDistribution in
                                                stateDistributionList)
                                            {
                                                XmlElement eDt = currentStateDistribution;
                                                stateDistribution = eDt;
                                                identityName = this.GetItemProperty(
                                                    stateDistribution, "related_id/Item/name");
                                                identityId = this.GetItemProperty(
                                                    stateDistribution, "related_id/Item/id");

                                                //** handle on-the-fly named built-in identities: Creator, Owner, Manager
                                                if (string.Equals(
                                                    identityId, SysIdentities.Creator, StringComparison.Ordinal) ||
                                                    string.Equals(
                                                        identityId, SysIdentities.Owner, StringComparison.Ordinal) ||
                                                    string.Equals(
                                                        identityId, SysIdentities.Manager, StringComparison.Ordinal))
                                                {
                                                    // Creator, Owner and Manager are resolved against
                                                    // the stored item; all other identities use their
                                                    // name as given.
                                                    identityName =
                                                        this.CCO.Utilities.GetSystemIdentity(
                                                            identityName, lcProps);
                                                }

                                                //** end of handle on-the-fly named built-in identities processing
                                                this.CCO.Email.SendEmailToIdentityInternal(
                                                    identityName, subject, bodyPlain, bodyHtml,
                                                    fromUser);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                // Reset only after every key has been processed: HasPromoteEmails becomes false,
                // and the next registration starts a fresh dictionary. An exception during sending
                // leaves it set.
                this._transactionPromoteEmailsDict = null;
            }
        }


        internal bool HasWorkflowEmails()
        {
            // True while any workflow email is waiting to be sent.
            return this._workflowEmailsList.Count > 0;
        }

        /// <summary>
        /// Sends the list in insertion order; it is cleared only after the loop finishes, so an
        /// exception while sending leaves every entry in place, including those already sent.
        /// </summary>
        public void TransactionSendWorkflowEmails()
        {
            if (!HasWorkflowEmails())
            {
                return;
            }

            foreach (WorkflowEmail email in this._workflowEmailsList)
            {
                this.CCO.Email.SendEmailToIdentityInternal(
                    email.IdentityName, email.Subject, email.PlainBody, email.HtmlBody,
                    email.FromUser);
            }
            this._workflowEmailsList.Clear();
        }

        /// <summary>
        /// For each relationship type name: deleted source ids are dropped, counts start at zero,
        /// exclusion-linked subclass tables are loaded once per type, and rows are counted per
        /// source id with a GROUP BY. Counts are then checked against Min_occurs and Max_occurs,
        /// writing the error into outDom and throwing on the first violation. The permission check
        /// runs last. The collected ids are not cleared here.
        /// </summary>
        internal void TransactionCheckItemsRelationshipsInternal(XmlDocument outDom)
        {
            InnovatorDatabase innDatabase = this.InnDatabase;
            string sql = null;
            InnovatorDataSet rs = null;
            InnovatorDBCommandParameterCollection parameters
                = new InnovatorDBCommandParameterCollection();
            // Caches subclass table names per relationship type name for this call only.
            Dictionary<string, string[]> lazyRelTables
                = new Dictionary<string, string[]>();
            string exclusionRelTable = innDatabase.GetTableName("Exclusion");

            foreach (KeyValuePair<string, List<string>> pair in
                this._transactionRelsToCheckDict)
            {
                string of_type = pair.Key;
                List<string> itemIdList = pair.Value;
                // Seeding every live id with 0 matters because GROUP BY returns no row for a
                // source with no relationships, yet such a source must still fail a positive
                // Min_occurs.
                Dictionary<string, long> countOfRelsBySourceId
                    = new Dictionary<string, long>();
                List<string> aliveItemIdList = new List<string>();
                for (int i = 0; i <= itemIdList.Count - 1; i++)
                {
                    string id = itemIdList[i];
                    // Ids already deleted in this transaction according to AllDeletedIds are left
                    // out of every count.
                    if (!this.CCO.DeleteItem.AllDeletedIds.ContainsKey(id))
                    {
                        countOfRelsBySourceId[id] = 0;
                        aliveItemIdList.Add(id);
                    }
                }
                // A type whose sources were all deleted is skipped without any cache or database
                // lookup.
                if (aliveItemIdList.Count == 0)
                {
                    continue;
                }
                RelationshipTypeInfo relTypeInfo
                    = this.CCO.Cache.GetRelTypeInfoFromCache(
                        CriteriaForRelationshipType.Name, of_type);
                string[] additionalItemTables = null;
                // additionalItemTables comprises tables of additional subclasses.
                // Example: Inbasket Task relationship can return additional Item records which have one of following itemtypes: Activity, Activity Task, Client Task (see also schema for Inbasket Task).
                if (!lazyRelTables.TryGetValue(of_type, out additionalItemTables))
                {
                    // Finds relationship types linked to this one through Exclusion rows in either
                    // direction, excluding self-links, and returns the instance_data of each one's
                    // relationship ItemType; each becomes a table name below.
                    sql = "SELECT DISTINCT rt.name          name, \r\n"
                        + "                it.instance_data instance_data \r\n"
                        + "FROM   " + innDatabase.GetTableName("RelationshipType")
                        + " rt, \r\n"
                        + "       " + innDatabase.GetTableName("ItemType")
                        + " it \r\n"
                        + "WHERE  rt.relationship_id = it.id \r\n"
                        + "       AND rt.id IN (SELECT related_id id \r\n"
                        + "                     FROM   " + exclusionRelTable + "\r\n"
                        + "                     WHERE  source_id = @id \r\n"
                        + "                            AND related_id <> source_id \r\n"
                        + "                     UNION \r\n"
                        + "                     SELECT source_id id \r\n"
                        + "                     FROM   " + exclusionRelTable + "\r\n"
                        + "                     WHERE  related_id = @id \r\n"
                        + "                            AND related_id <> source_id) \r\n"
                        + "ORDER  BY rt.name ";
                    parameters.Clear();
                    parameters.Add(
                        "@id", InnovatorDataType.item_, relTypeInfo.Id);
                    rs = innDatabase.ExecuteSelectCommand(sql, parameters);
                    // Sized to the row count, so a type with no exclusion links gets an empty
                    // array and the subclass checks are skipped.
                    additionalItemTables = new string[rs.RowsNumber];
                    for (int i = 0; i <= rs.RowsNumber - 1; i++)
                    {
                        additionalItemTables[i]
                            = innDatabase.GetTableName(Conversions.ToString(rs["instance_data"]));
                        rs.MoveNext();
                    }
                    lazyRelTables.Add(of_type, additionalItemTables);
                }
                // Builds one SQL clause and parameter set over all live source ids; the same
                // criteria and parameters are reused for the subclass counts.
                ItemCriteria relTableSourceIdCriteria = new ItemCriteria(
                    this.CCO.ErrorLookup, "source_id", aliveItemIdList);
                // count of rel by its source id
                sql = "SELECT [SOURCE_ID], \r\n"
                    + "\t\tCOUNT(*) \r\n"
                    + "FROM   " + innDatabase.GetTableName(relTypeInfo) + "\r\n"
                    + "WHERE  " + relTableSourceIdCriteria.SqlClause + "\r\n"
                    + "GROUP  BY [SOURCE_ID]";
                // The parameter collection is shared with the exclusion query, so it is cleared
                // before the criteria parameters go in.
                parameters.Clear();
                parameters.Add(relTableSourceIdCriteria);
                rs = innDatabase.ExecuteSelectCommand(sql, parameters);
                while (!rs.Eof)
                {
                    // Replaces the seeded zero for each source id that has rows; the integer count
                    // is widened to long when stored.
                    countOfRelsBySourceId[Conversions.ToString(rs[0])] = Conversions.ToInteger(rs[1, 0]);
                    rs.MoveNext();
                }
                // Visits every live source id, including those seeded with 0 and not returned by
                // the query.
                foreach (KeyValuePair<string, long> propId in countOfRelsBySourceId)
                {
                    // needToCheck stays true unless a subclass table holds rows for these sources.
                    long countOfRels = propId.Value;
                    bool needToCheck = true;
                    // additional items can be N/A
                    // additional subclass - Client Task
                    // So condition from schema on Client Task can be violated but Inbastet Task can be without error.
                    // Assume, that we have 1 Inbasket Task and 0 Client Tasks.
                    // 'Client Task Min_occurs' is 1 ... but we have 0 Client Task 
                    // and it's ok, because we have no any attemnpt to append in order to tables of additional subclasses.
                    // If attempt is, then check schema rules for additional subclasses

                    // nothing to chek if no tables for additional subclasses found.
                    if (additionalItemTables.Length > 0)
                    {
                        // Each subclass count uses the criteria for all live source ids of this
                        // type, not only the current one.
                        for (int i = 0; i <= additionalItemTables.Length - 1; i++)
                        {
                            sql = "SELECT COUNT(*) \r\n"
                                + "FROM   " + additionalItemTables[i] + "\r\n"
                                + "WHERE  " + relTableSourceIdCriteria.SqlClause;
                            InnovatorDataSet countRs = innDatabase.ExecuteSelectCommand(sql, parameters);
                            // Oh, we have some additional subclass.
                            if (Conversions.ToLong(countRs[0]) > 0)
                            {
                                // Example: 0 rows of this type and 3 in a subclass table means no
                                // min or max check; 2 rows of this type and 3 in a subclass table
                                // throws the internal error.
                                if (countOfRels > 0)
                                {
                                    // so check scheme rules for this additional subclass
                                    XML.SetErrorMessage(
                                        outDom, FaultCodes.Aras_GeneralServerFault,
                                        this.CCO.ErrorLookup.Lookup(
                                            "TransactionCheckItemsRelationships_InternalError"));
                                    throw new InnovatorServerException(outDom);
                                }
                                needToCheck = false;
                            }
                        }
                    }
                    if (needToCheck)
                    {
                        if (!relTypeInfo.Min_occursIsNull)
                        {
                            long minOccursRel = relTypeInfo.Min_occurs;
                            // A minimum of 0 or less disables the check. Example: Min_occurs 2 and
                            // a count of 1 throws TooFewRels with the values 1, the type name and
                            // "2".
                            if (minOccursRel > 0 && (countOfRels < minOccursRel))
                            {
                                XML.SetErrorMessage(
                                    outDom, FaultCodes.Aras_GeneralServerFault,
                                    this.CCO.ErrorLookup.Lookup(
                                        "TransactionCheckItemsRelationships_TooFewRels", countOfRels,
                                        of_type, Conversions.ToString(minOccursRel)));
                                throw new InnovatorServerException(outDom);
                            }
                        }
                        if (!relTypeInfo.Max_occursIsNull)
                        {
                            long maxOccurs = relTypeInfo.Max_occurs;
                            // A maximum of 0 means no limit. Example: Max_occurs 3 and a count of
                            // 4 throws TooManyRels with the type name and "3".
                            if (maxOccurs != 0 && (countOfRels > maxOccurs))
                            {
                                XML.SetErrorMessage(
                                    outDom, FaultCodes.Aras_GeneralServerFault,
                                    this.CCO.ErrorLookup.Lookup(
                                        "TransactionCheckItemsRelationships_TooManyRels", of_type,
                                        Conversions.ToString(maxOccurs)));
                                throw new InnovatorServerException(outDom);
                            }
                        }
                    }
                    rs.MoveNext();
                }
            }
            // Reached only when every relationship check passed, since each failure has already
            // thrown.
            TransactionCheckPermissionsInternal(outDom);
        }

        /// <summary>
        /// Checks each key whose tally is above zero by counting ALLOWED_PERMISSION rows of that
        /// source marked as default; more than one throws MoreDefPerm. Example: tally 1 with two
        /// default rows throws, while one row passes. Keys with zero or negative tallies are not
        /// queried.
        /// </summary>
        void TransactionCheckPermissionsInternal(XmlDocument outDom)
        {
            InnovatorDatabase innDatabase = this.InnDatabase;

            foreach (KeyValuePair<string, short> sourceIdAndIsDefault
                in this._transactionPermissionsToCheckDict)
            {
                short checkValue = sourceIdAndIsDefault.Value;
                if (checkValue > 0)
                {
                    // The key holds "sourceId:ItemTypeName", and only the source id part is passed
                    // as the @id parameter.
                    string id = sourceIdAndIsDefault.Key.Substring(
                        0, sourceIdAndIsDefault.Key.IndexOf(':'));
                    string sql = "SELECT COUNT(*) \r\n"
                        + "FROM   " + innDatabase.GetTableName("ALLOWED_PERMISSION")
                        + "\r\n"
                        + "WHERE  [SOURCE_ID] = @id \r\n"
                        + "       AND [IS_DEFAULT] = @is_default ";
                    InnovatorDBCommandParameterCollection parameters
                        = new InnovatorDBCommandParameterCollection();
                    parameters.Add("@id", InnovatorDataType.item_, id);
                    // The flag is the constant "1", so every query counts default rows whatever
                    // the tally's value.
                    parameters.Add("@is_default", InnovatorDataType.boolean_, "1");
                    InnovatorDataSet rs = innDatabase.ExecuteSelectCommand(sql, parameters);
                    // Exactly one default row is allowed; zero rows pass this check.
                    if (Conversions.ToLong(rs[0]) > 1)
                    {
                        XML.SetErrorMessage(
                            outDom, FaultCodes.Aras_GeneralServerFault,
                            this.CCO.ErrorLookup.Lookup(
                                "TransactionCheckItemsRelationships_MoreDefPerm"));
                        throw new InnovatorServerException(outDom);
                    }
                }
            }
        }

        /// <summary>
        /// Kept for outside callers; Obsolete with false gives a compile warning, not an error. The
        /// other attributes only silence code analysis for the by-reference style.
        /// </summary>
        [Obsolete(
            "Obsolete since 9.3 SP6. Do not use in core.", false)]
        [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Design", "CA1045:DoNotPassTypesByReference",
            MessageId = "0#")]
        [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#")]
        [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "3#")]
        public void TransactionAddPostMethod(
            XmlDocument itemDom, string action, string newStateId, string transitionId)
        {
            // Same path as the internal document-based variant: the request item is taken out and
            // queued.
            TransactionAddPostMethodInternal(itemDom, action, newStateId, transitionId);
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        [Obsolete(
            "Obsolete since 9.3 SP6. Do not use in core.", false)]
        [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#")]
        [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Design", "CA1045:DoNotPassTypesByReference",
            MessageId = "0#")]
        public bool TransactionAddPromoteEmail(
            ref string stateId, ref string transId, ref string reqXml)
        {
            return TransactionAddPromoteEmailInternal(stateId, transId, reqXml);
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Design", "CA1045:DoNotPassTypesByReference",
            MessageId = "1#")]
        [Obsolete(
            "Obsolete since 9.3 SP6. Do not use in core.", false)]
        [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Design", "CA1045:DoNotPassTypesByReference",
            MessageId = "0#")]
        public void TransactionAddPermissionToCheck(
            ref string sourceId, ref string isDefault)
        {
            TransactionAddPermissionToCheckInternal(sourceId, isDefault);
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage(
            "Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [Obsolete(
            "Obsolete since 9.3 SP6. Do not use in core.", false)]
        public bool TransactionCheckItemsRelationships(ref XmlDocument outDom)
        {
            TransactionCheckItemsRelationshipsInternal(outDom);
            return true;
        }
    }

    /// <summary>
    /// Plain holder for one queued post-method: the item element, the action set on it before
    /// applying, and the new state and transition ids used to register promote emails once the
    /// apply succeeds.
    /// </summary>
    internal class TransactionItem
    {
        /// <summary>
        /// A reference to the caller's element; it is copied into a fresh document only when the
        /// queue is drained.
        /// </summary>
        internal XmlElement Item;
        /// <summary>
        /// Written into the item's "action" attribute just before the item is applied.
        /// </summary>
        internal string Action;
        /// <summary>
        /// Passed unchanged to promote-email registration after a successful apply; it may be null
        /// or empty.
        /// </summary>
        internal string NewStateId;
        /// <summary>
        /// An empty value makes the later send skip the Transition EMail lookup for this item.
        /// </summary>
        internal string TransitionId;

        /// <summary>
        /// Stores all four values as given, with no validation, so a null item is accepted and
        /// later dropped during execution.
        /// </summary>
        internal TransactionItem(
            XmlElement item, string action, string newStateId, string transitionId)
        {
            this.Item = item;
            this.Action = action;
            this.NewStateId = newStateId;
            this.TransitionId = transitionId;
        }
    }
}
