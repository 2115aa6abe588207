using System;

using Aras.Common;

namespace Aras.Server.Core
{
    /// <summary>
    /// Context of method call
    /// </summary>
    public abstract class BaseCallContext : IDisposable
    {
        /// <summary>
        /// Release associated resources in derived classes
        /// </summary>
        /// <param name="disposing"> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        protected abstract void Dispose(bool disposing);

        /// <summary>
        /// Release associated resources
        /// </summary>
        public void Dispose()
        {
            // Derived classes release their resources with disposing set to true, so managed
            // members may still be touched there.
            this.Dispose(true);
            // After an explicit Dispose there is nothing left for a finalizer to do, so
            // finalization is suppressed for this instance.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// By derived classes
        /// </summary>
        protected BaseCallContext()
        {
        }
    }


    /// <summary>
    /// Bundles every service used during one call; each service gets this context at construction
    /// and reaches the others through it.
    /// </summary>
    public class CallContext : Aras.Server.Core.BaseCallContext
    {
        /// <summary>
        /// Key for the session entry that holds the user validation result; internal so other
        /// classes in this assembly can read and write the same entry.
        /// </summary>
        internal const string ValidateUserXmlResultSessionKey = "aras_validateUserXmlResult_sessionKey";

        private readonly IInnovatorContext _context;
        private System.Web.HttpRequest _request;
        private System.Web.HttpResponse _response;

        // server methods
        private Tasks _tasks;

        //server objects
        private Aras.Server.Core.Cache _cache;
        private ErrorLookup _errorLookup;
        private Logger _logger;

        private Lifecycle _lifeCycle;

        private XmlProxy _xml;
        private Permissions _permissions;
        private ApplyItemProxy _applyItem;
        private AddItemProxy _addItem;
        private GetItemProxy _getItem;
        private ItemMethods _itemMethods;
        private Delete _deleteItem;
        private LockUnlock _lockUnlock;
        private VersionItemProxy _versionItem;
        private UpdateItemProxy _updateItem;
        private DB _db;
        private Variables _variables;
        private Transformation _transformation;
        private Transaction _transaction;
        private ExportImport _exportImport;
        private UtilitiesProxy _utilities;
        private Workflow _workflow;
        private GetItemGrid _getItemGrid;
        private Startup _startup;
        private Email _email;
        private WhereUsed _whereUsed;

        private History _history;
        private RequestState _requestState;

        private ServerEvents _serverEvents;
        private ISystemEventController _systemEventController;

        /// <summary>
        /// Builds every service in a fixed order. The later steps use properties of services built
        /// earlier, so the order must be kept.
        /// </summary>
        private void Init()
        {
            // Only an HTTP-backed context carries a request and response. Any other
            // IInnovatorContext leaves both null, so Request and Response return null.
            InnovatorContext innContext = _context as InnovatorContext;
            if (innContext != null)
            {
                _request = innContext.HttpRequest;
                _response = innContext.HttpResponse;
            }

            // The cache is built first, because SystemEvent, WhereUsed and ErrorLookup.Initialize
            // below are given it.
            _cache = new Cache(this);

            // Reads SessionII, so _context must already be assigned before Init runs; every
            // constructor assigns it first.
            _logger = new Logger(this.SessionII);

            // instantiate methods

            // xml methods
            _xml = new XmlProxy(this);

            // Variables is passed directly to WhereUsed and to SystemEvent further down, so it has
            // to exist before them.
            _variables = new Variables(this);

            // DB is the only member released in Dispose(bool).
            _db = new DB(this);

            _tasks= new Tasks(this);

            // aml methods
            _getItem = new GetItemProxy(this);
            _utilities = new UtilitiesProxy(this);
            // ErrorLookup is only built here. Its dependencies are wired in at the end of Init,
            // once Logger, Cache, GetItem and XML all exist.
            _errorLookup = new ErrorLookup(this);
            _lifeCycle = new Lifecycle(this);
            _permissions = new Permissions(this);
            _applyItem = new ApplyItemProxy(this);
            _addItem = new AddItemProxy(this);

            _history = new History(this);

            _itemMethods = new ItemMethods(this);
            _deleteItem = new Delete(this);
            _lockUnlock = new LockUnlock(this);
            _versionItem = new VersionItemProxy(this);

            // instantiate objects
            _updateItem = new UpdateItemProxy(this);
            _transformation = new Transformation(this);
            _transaction = new Transaction(this);
            _exportImport = new ExportImport(this);
            _workflow = new Workflow(this);
            _getItemGrid = new GetItemGrid(this);
            _startup = new Startup(this);
            _email = new Email(this);
            _serverEvents= new ServerEvents(this);
            // Built from the context's properties rather than from this, so ApplyItem, DB, Cache,
            // ErrorLookup, Utilities and Variables must all already be set.
            _systemEventController = new SystemEvent(ContextII, ApplyItem, DB, Cache, ErrorLookup, Utilities, Variables);

            _requestState = new RequestState();
            // Takes the Cache, ErrorLookup and XML properties, so it must come after they are
            // assigned.
            _whereUsed = new WhereUsed(this.Cache, this.ErrorLookup, this.XML, _variables);
            // Must be the last step, since it needs Logger, Cache, GetItem and XML to be non-null.
            this.ErrorLookup.Initialize(this.Logger, this.Cache, this.GetItem, this.XML);
        }

        /// <summary>
        /// Initialize CallContext
        /// </summary>
        /// <param name="context">HttpContext of the current callscope</param>
        /// <exception cref="ArgumentNullException"/>
        public CallContext(System.Web.HttpContext context)
        {
            // Fails early, before Init builds any services.
            if (context == null)
                throw new ArgumentNullException("context", "HttpContext cannot be null");

            // Wraps the HttpContext so that Request, Response and the Http* properties below
            // return real objects.
            _context = new InnovatorContext(context);
            Init();
        }

        /// <summary>
        /// Initialize CallContext
        /// </summary>
        /// <param name="application">HttpApplication of the current callscope</param>
        /// <exception cref="ArgumentNullException"/>
        public CallContext(System.Web.HttpApplication application)
        {
            if (application == null)
                throw new ArgumentNullException("application");
            _context = new InnovatorContext(application);
            Init();
        }

        /// <summary>
        /// Initialize CallContext
        /// </summary>
        /// <param name="context">InnovatorContext of the current callscope</param>
        /// <exception cref="ArgumentNullException"/>
        internal CallContext(IInnovatorContext context)
        {
            // Allows a context that is not HTTP-backed. The public Http* properties then return
            // null, while the *II properties still work.
            if (context == null)
                throw new ArgumentNullException("context", "InnovatorContext cannot be null");
            _context = context;
            Init();
        }

        #region BaseCallContext abstract members implementation

        /// <summary>
        /// Release associated resources
        /// </summary>
        /// <param name="disposing"> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            // Only DB is released, and only on an explicit Dispose; the other services are left to
            // the garbage collector.
            if (disposing)
            {
                _db.Dispose();
            }
        }

        #endregion BaseCallContext abstract members implementation

        internal ServerEvents ServerEvents
        {
            get
            {
                return _serverEvents;
            }
        }

        public Aras.Server.Core.IContextState RequestState
        {
            get
            {
                return _requestState;
            }
        }

        internal Aras.Server.Core.History History
        {
            get
            {
                return _history;
            }
        }

        internal WhereUsed WhereUsed
        {
            get
            {
                return _whereUsed;
            }
        }

        /// <summary>
        /// Http context used for call scope
        /// </summary>
        public System.Web.HttpContext Context
        {
            // Null when the context is not an InnovatorContext.
            get
            {
                var innContext = this._context as InnovatorContext;
                return null != innContext
                           ? innContext.HttpContext
                           : null;
            }
        }

        /// <summary>
        /// Http context used for call scope
        /// </summary>
        internal IInnovatorContext ContextII
        {
            get
            {
                return this._context;
            }
        }

        /// <summary>
        /// Http application state used for call scope
        /// </summary>
        /// <remarks>work for InnovatorContext type of context, otherwise null</remarks>
        public System.Web.HttpApplicationState Application
        {
            get
            {
                var innContext = this._context as InnovatorContext;
                return null != innContext
                           ? innContext.HttpApplication
                           : null;
            }
        }

        /// <summary>
        /// Http application state used for call scope
        /// </summary>
        internal IInnovatorApplication ApplicationII
        {
            get
            {
                // Unlike Application, this works for any IInnovatorContext.
                return _context.Application;
            }
        }

        /// <summary>
        /// Http server used for call scope
        /// </summary>
        /// <remarks>work for InnovatorContext type of context, otherwise null</remarks>
        public System.Web.HttpServerUtility Server
        {
            get
            {
                var innContext = this._context as InnovatorContext;
                return null != innContext
                           ? innContext.HttpServer
                           : null;
            }
        }

        /// <summary>
        /// Http session used for call scope
        /// </summary>
        /// <remarks>work for InnovatorContext type of context, otherwise null</remarks>
        public System.Web.SessionState.HttpSessionState Session
        {
            get
            {
                var innContext = this._context as InnovatorContext;
                return null != innContext
                           ? innContext.HttpSession
                           : null;
            }
        }

        /// <summary>
        /// Http session used for call scope
        /// </summary>
        internal IInnovatorSession SessionII
        {
            get
            {
                return _context.Session;
            }
        }

        /// <summary>
        /// Http request used for call scope
        /// </summary>
        /// <remarks>work for InnovatorContext type of context, otherwise null</remarks>
        public System.Web.HttpRequest Request
        {
            get
            {
                return _request;
            }
        }

        /// <summary>
        /// Http response used for call scope
        /// </summary>
        /// <remarks>work for InnovatorContext type of context, otherwise null</remarks>
        public System.Web.HttpResponse Response
        {
            get
            {
                return _response;
            }
        }

        //------------------------------------------------------------
        // Methods to access functions requested major parts
        //------------------------------------------------------------
        /// <summary>
        /// Methods for checking lifecycle state transitions etc
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "LifeCycle")]
        public Lifecycle LifeCycle
        {
            get
            {
                return this._lifeCycle;
            }
        }

        /// <summary>
        /// The system item types the server code names.
        /// </summary>
        internal SystemItemTypes ItemTypes
        {
            get
            {
                return SystemItemTypes.Instance;
            }
        }

        /// <summary>
        /// Global methods for xml processing
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "XML")]
        public XmlProxy XML
        {
            get
            {
                return this._xml;
            }
        }

        /// <summary>
        /// methods for querying and determining the users permission rights
        /// </summary>
        public Permissions Permissions
        {
            get
            {
                return this._permissions;
            }
        }

        /// <summary>
        /// Aml query interface.
        /// </summary>
        public ApplyItemProxy ApplyItem
        {
            get
            {
                return this._applyItem;
            }
        }

        /// <summary>
        /// Aml query interface for creating new items
        /// </summary>
        public AddItemProxy AddItem
        {
            get
            {
                return this._addItem;
            }
        }

        /// <summary>
        /// Database access
        /// </summary>
        public DB DB
        {
            get
            {
                return this._db;
            }
        }

        /// <summary>
        /// Aml query interface for getting items.
        /// </summary>
        public GetItemProxy GetItem
        {
            get
            {
                return this._getItem;
            }
        }

        public UtilitiesProxy Utilities
        {
            get
            {
                return this._utilities;
            }
        }

        public Variables Variables
        {
            get
            {
                return this._variables;
            }
        }

        /// <summary>
        /// Aml query interface for updating items
        /// </summary>
        public UpdateItemProxy UpdateItem
        {
            get
            {
                return this._updateItem;
            }
        }

        public ItemMethods ItemMethods
        {
            get
            {
                return this._itemMethods;
            }
        }

        internal Delete DeleteItem
        {
            get
            {
                return this._deleteItem;
            }
        }

        internal LockUnlock LockUnlock
        {
            get
            {
                return this._lockUnlock;
            }
        }

        internal VersionItemProxy VersionItem
        {
            get
            {
                return this._versionItem;
            }
        }

        /// <summary>
        /// Methods for transforming items
        /// </summary>
        public Transformation Transformation
        {
            get
            {
                return this._transformation;
            }
        }

        /// <summary>
        /// Methods for tracking transactions and commit/rollback them on sql.
        /// </summary>
        public Transaction Transaction
        {
            get
            {
                return this._transaction;
            }
        }

        /// <summary>
        /// Methods for importing/exporting items
        /// </summary>
        public ExportImport ExportImport
        {
            get
            {
                return this._exportImport;
            }
        }

        /// <summary>
        /// Workflow methods.
        /// </summary>
        public Workflow Workflow
        {
            get
            {
                return this._workflow;
            }
        }

        public Aras.Server.Core.Cache Cache
        {
            get
            {
                return this._cache;
            }
        }

        /// <summary>
        /// Methods for preparation data to be injected into grid.
        /// </summary>
        public GetItemGrid GetItemGrid
        {
            get
            {
                return this._getItemGrid;
            }
        }

        public Startup Startup
        {
            get
            {
                return this._startup;
            }
        }

        /// <summary>
        /// Email methods.
        /// </summary>
        public Email Email
        {
            get
            {
                return this._email;
            }
        }

        public ErrorLookup ErrorLookup
        {
            get
            {
                return this._errorLookup;
            }
        }

        internal Logger Logger
        {
            get
            {
                return this._logger;
            }
        }

        public Tasks Tasks
        {
            get
            {
                return this._tasks;
            }
        }

        internal ISystemEventController SystemEvent
        {
            get
            {
                return _systemEventController;
            }
        }

    }
}
