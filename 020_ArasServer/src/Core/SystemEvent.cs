/*
 * Runs the handler methods registered for a system event and writes event log records. The public
 * constructor builds a factory instance. Its indexer returns one instance per event type, cached
 * in context.Items. Each such instance reads the log level from the cache and chooses how faults
 * are handled: FailedLogin events pass a fault from one handler to the next as input, and all
 * other events throw on the first fault. The handler list and the log descriptor are loaded lazily
 * on first use.
 */
using System;
using System.Globalization;
using System.Xml;

namespace Aras.Server.Core
{
	internal class SystemEvent : ISystemEvent, ISystemEventController
	{
		#region Stores fields
		/// <summary>
		/// an enum value of <see cref="EventSpecificData"/>
		/// </summary>
		private readonly EventSpecificData _pEventType;
		private readonly SystemEventLog _pSystemEventLog;
		private readonly int _pSystemEventLogLevel;
		private readonly IFireSystemEventStrategy _pFireSystemEventStrategy;
		private SystemEventLogDescriptor _pSystemEventLogDescriptor;
		private SystemEventHandlerCollection _pSystemEventHandlerCollection;
		#endregion

		private readonly ICache cache;

		private readonly IInnovatorContext context;

		private readonly IApplyItem applyItem;

		private readonly IDatabase db;

		private readonly IErrorLookup errorLookup;

		private readonly IUtilities utilities;

		private readonly IVariables variables;

		#region Constructor

		/// <summary>
		/// This constructor sets no event type, strategy, log or level. Fire and
		/// CreateSystemLogRecord therefore need an instance obtained through the indexer.
		/// </summary>
		internal SystemEvent(IInnovatorContext context, IApplyItem applyItem, IDatabase db, ICache cache, IErrorLookup errorLookup, IUtilities utilities, IVariables variables)
		{
			this.cache = cache;
			this.context = context;
			this.applyItem = applyItem;
			this.errorLookup = errorLookup;
			this.utilities = utilities;
			this.variables = variables;
			this.db = db;
		}

		private SystemEvent(IInnovatorContext context, IApplyItem applyItem, IDatabase db, ICache cache, IErrorLookup errorLookup, IUtilities utilities, IVariables variables, EventSpecificData eventType) : this(context, applyItem, db, cache, errorLookup, utilities, variables)
		{
			_pEventType = eventType;

			// A missing or non-integer SystemEventLogLevel sets the threshold to Int32.MinValue,
			// so every descriptor passes the check in CreateSystemLogRecord.
			var varInfo = this.cache.GetVarInfoFromCache("SystemEventLogLevel", null);
			if (varInfo == null || !Int32.TryParse(varInfo.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, out _pSystemEventLogLevel))
				_pSystemEventLogLevel = Int32.MinValue;

			if (eventType == EventSpecificData.FailedLogin)
				_pFireSystemEventStrategy = new OutDomFaultToInDom(this.applyItem);
			else
				_pFireSystemEventStrategy = new ThrowOnFaultInOutDom(this.applyItem);

			_pSystemEventLog = new SystemEventLog(utilities, context.Session, errorLookup, variables, db, cache);
		}

		#endregion

		#region Properties

		/// <summary>
		/// Gets a value of type <see cref="EventSpecificData"/>
		/// </summary>
		internal EventSpecificData EventType
		{
			get { return _pEventType; }
		}

		#endregion

		private interface IFireSystemEventStrategy
		{
			XmlDocument Fire(SystemEvent systemEvent, XmlDocument inDom, object eventData);
		}

		#region IEventSafeSystemEventController implementation

		public void CreateSystemLogRecord(string methodName, string loginName, string comment)
		{
			// If no descriptor is available, no record is written.
			if (this.SystemEventLogDescriptor == null) return;
			// Example: with a threshold of 3, a descriptor with LogLevel 2 is skipped, and one
			// with 3 or more is logged.
			if (this.SystemEventLogDescriptor.LogLevel < _pSystemEventLogLevel) return;

			_pSystemEventLog.CreateSystemLogRecord(this.SystemEventLogDescriptor, _pEventType, methodName, loginName, comment);
		}

		#endregion

		#region private implementation

		private SystemEventLogDescriptor SystemEventLogDescriptor
		{
			get
			{
				// The descriptor is created once per instance, and this instance is passed to the
				// factory method.
				if (_pSystemEventLogDescriptor == null) _pSystemEventLogDescriptor = Core.SystemEventLogDescriptor.Create(cache, db, this);
				return _pSystemEventLogDescriptor;
			}
		}

		private SystemEventHandlerCollection SystemEventHandlerList
		{
			get
			{
				if (_pSystemEventHandlerCollection == null) _pSystemEventHandlerCollection = new SystemEventHandlerCollection(cache, db, this);
				return _pSystemEventHandlerCollection;
			}
		}

		#endregion

		#region ISystemEvent implementation
		public ISystemEvent this[EventSpecificData eventSpecificData]
		{
			get
			{
				// Example key: FailedLogin gives 'SystemEvent_FailedLogin'. Without a context or
				// item store, every call builds a fresh instance and nothing is cached.
				string key = String.Format(CultureInfo.InvariantCulture, "SystemEvent_{0}", eventSpecificData);
				if (context == null || context.Items == null)
					return new SystemEvent(context, applyItem, db, cache, errorLookup, utilities, variables, eventSpecificData);

				object systemEvent = context.Items[key];
				if (systemEvent == null)
				{
					SystemEvent sysEvent = new SystemEvent(context, applyItem, db, cache, errorLookup, utilities, variables, eventSpecificData);
					// Later calls for the same event type within this context reuse this instance,
					// along with its loaded handlers and descriptor.
					context.Items[key] = sysEvent;
					return sysEvent;
				}
				return (SystemEvent)systemEvent;
			}
		}

		public XmlDocument Fire(XmlDocument inDom, object eventData)
		{
			return _pFireSystemEventStrategy.Fire(this, inDom, eventData);
		}

		private class ThrowOnFaultInOutDom : IFireSystemEventStrategy
		{
			private readonly IApplyItem applyItem;

			internal ThrowOnFaultInOutDom(IApplyItem applyItem)
			{
				this.applyItem = applyItem;
			}

			public XmlDocument Fire(SystemEvent systemEvent, XmlDocument inDom, object eventData)
			{
				XmlDocument outDom = XML.CreateNewXMLDocument("<empty/>");
				// Both documents are reset before each handler, so every handler sees the caller's
				// input and the last handler's output is returned.
				if (inDom == null) inDom = XML.CreateNewXMLDocument("<empty/>");
				string inXml = inDom.OuterXml;

				foreach (CacheMethodInfo methodInfo in systemEvent.SystemEventHandlerList)
				{
					outDom.LoadXml("<empty/>");
					inDom.LoadXml(inXml);
					applyItem.ExecuteSystemEvent(methodInfo, inDom, outDom, systemEvent.EventType, eventData);
					// The first fault aborts the handlers that remain.
					if (XML.HasAnyFault(outDom))
						throw new InnovatorServerException(outDom);
				}
				// With no handlers registered, the result is the <empty/> document.
				return outDom;
			}
		}

		private class OutDomFaultToInDom : IFireSystemEventStrategy
		{
			private IApplyItem applyItem;

			// Pass the soap fault from one item() to the next as the inDom
			internal OutDomFaultToInDom(IApplyItem applyItem)
			{
				this.applyItem = applyItem;
			}
			public XmlDocument Fire(SystemEvent systemEvent, XmlDocument inDom, object eventData)
			{
				XmlDocument outDom = XML.CreateNewXMLDocument("<empty/>");

				foreach (CacheMethodInfo methodInfo in systemEvent.SystemEventHandlerList)
				{
					// A fault from the previous handler replaces inDom with a copy of that fault
					// and clears outDom. Without a fault, outDom is not cleared, so the next
					// handler writes into the earlier output. Example: if handler A faults, both B
					// and C receive A's fault as input unless B faults in turn.
					if (XML.HasAnyFault(outDom))
					{
						inDom = (XmlDocument)outDom.Clone();
						outDom.LoadXml("<empty/>");
					}
					applyItem.ExecuteSystemEvent(methodInfo, inDom, outDom, systemEvent.EventType, eventData);
				}
				// Nothing is thrown here; a fault from the last handler is returned to the caller
				// in outDom.
				return outDom;
			}
		}
		#endregion //ISystemEvent Implementation

	}
}
