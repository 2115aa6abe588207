/*
 * Sets up the server context for one request and then runs that request through a controller that
 * processes it and writes its response. InnovatorServerPreMain initializes the current
 * InnovatorServerContext from CCO and records starting tick and CPU readings on CCO.Logger for
 * performance logging. InnovatorServerMain then builds a SoapActionRequestController and passes it
 * to the internal innovatorserver_main, which wraps processing in Enter and Exit traces. The
 * snake_case methods and the logging helpers forward to the newer methods or to CCO.
 */
using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Web.Services;
using System.Xml.Serialization;

using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core 
{
	public class Startup : CCProxy
	{
		internal Startup(CallContext callContext) : base(callContext) { }
		public void InnovatorServerPreMain()
		{
			InnovatorServerContext.InitCurrent(CCO);
			StartLogCpu();
		}

		[Obsolete("Obsolete starting from 9.3 SP5. Use InnovatorServerPreMain instead.", false)]
		public void innovatorserver_pre_main()
		{
			InnovatorServerPreMain();
		}

		/// <summary>
		/// Start CPU timer to get the IOM performance data
		/// </summary>
		private void StartLogCpu()
		{
			CCO.Logger.start_soap_ticks = Environment.TickCount;
			// The last-logged tick count starts at the request start, so the first logged interval
			// is measured from here.
			CCO.Logger.log_last_ticks = CCO.Logger.start_soap_ticks;

			string perfLoggingLevel = "";
			try
			{
				perfLoggingLevel = (Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "performance_logging", "")));
			}
			catch (ServerConfigException) { } // Operating parameter probably not loaded yet, assume performance_logging is set to "".

			// The comparison is ordinal, so only the exact lowercase value "cpu" turns on the
			// processor-time reading.
			if (string.Equals(perfLoggingLevel, "cpu", StringComparison.Ordinal))
			{
				CCO.Logger.start_soap_cpu = Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds;
			}
			// This runs in both cases, so log_last_cpu is copied from start_soap_cpu even when no
			// CPU reading was taken above.
			CCO.Logger.log_last_cpu = CCO.Logger.start_soap_cpu;
		}
		
		[Obsolete("Obsolete starting from 9.3 SP5. Use InnovatorServerMain instead.", false)]
		public void innovatorserver_main()
		{
			var controller = new SoapActionRequestController(CCO);

			innovatorserver_main(controller);
		}

		public void InnovatorServerMain()
		{
			var controller = new SoapActionRequestController(CCO);
			innovatorserver_main(controller);
		}

		/// <summary>
		/// Internal overload that takes any IInnovatorRequestController, so a controller other than
		/// the SOAP one can be supplied.
		/// </summary>
		internal void innovatorserver_main(IInnovatorRequestController controller)
		{
			CCO.ContextII.WriteTrace("Enter", "innovatorserver_main");
		
			var catch_unexpected_exceptions = CCO.Utilities.startup_catchp();
			try
			{
				var response = controller.ProcessRequest();
				response.EmitResponse(CCO);				
			}
			catch (System.Threading.ThreadAbortException ex)
			{
				// Both branches rethrow the abort; this flag only decides whether the exception
				// message is traced first.
				if (catch_unexpected_exceptions == false)
				{
					throw;
				}

				CCO.ContextII.WriteTrace("Exception", ex.Message);
				throw;
			}
			finally
			{
				// Runs on success and on exception alike, so every Enter trace gets a matching
				// Exit trace.
				CCO.ContextII.WriteTrace("Exit", "innovatorserver_main");
			}
		}



		#region Methods for backward compatible
		[Obsolete("this method is now in CCO.Utilities")]
		public string HTTP_GETVAR(string name)
		{
			return CCO.Utilities.HTTP_GETVAR(name);
		}

		[Obsolete("this method is now in CallContext.Logger")]
		public void debuglog(string reason, Object msg)
		{
			CCO.Logger.debuglog(reason, msg);
		}

		[Obsolete("this method is now in CallContext.Logger")]
		public bool debuglogp()
		{
			return CCO.Logger.debuglogp();
		}
		#endregion
	}
}
