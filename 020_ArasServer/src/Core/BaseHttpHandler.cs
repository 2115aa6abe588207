/*
 * Serves as an ASP.NET page base whose constructor wires Init, Load, Error and Unload handlers.
 * Init builds the per-request CallContext, registers it as the current server context, creates an
 * empty response document and records the start tick count. When the performance_logging parameter
 * is "cpu", Init also records the starting processor time. Error turns the pending exception into
 * a SOAP fault or error message in the response document and emits it, and Unload disposes the
 * CallContext. DebugLog appends XML event records to a file under a lock on the session object,
 * and only when the log flag is 1.
 */
using System;
using System.Diagnostics;
using System.Xml;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Globalization;
using System.Runtime.InteropServices;
using Aras.Net;
using Aras.Server.Core;
using Aras.VisualBasic.CompilerServices;
using Aras.Web.Configuration;
using System.Security.Cryptography;
using System.Threading;
using System.Timers;

namespace Aras.Server.Core
{
  ///<summary>
  /// Base class for all http handlers.
  ///</summary>
  public class BaseHttpHandler : System.Web.UI.Page
  {
    /// <summary>
    /// Per-request call context created in Page_OnInit and disposed in Page_OnUnload; subclasses
    /// can use it in their own Load handlers because Init runs before Load.
    /// </summary>
    protected CallContext CCO;

    /// <summary>
    /// Response document that Page_OnError fills with a fault and innovatorserver_emit_response
    /// writes out.
    /// </summary>
    private XmlDocument _responseDom;
    private string soap_action;
    /// <summary>
    /// Logging switch: only the value 1 enables DebugLog, and DebugLog sets it to 0 while writing
    /// so any logging triggered during the write is skipped.
    /// </summary>
    private int _logFlag = -1;
    private string logFilename;
    private int _startSoapTicks;
    /// <summary>
    /// Processor seconds at request start, or -1 when CPU timing is off; through _logLastCpu the -1
    /// also keeps DebugLog from sampling CPU.
    /// </summary>
    private double _startSoapCpu = -1;
    private int _logLastTicks;
    private double _logLastCpu;
    private bool logprettyflag = false;

    private bool DebugLogP()
    {
      if (_logFlag == 1)
        return true;
      else
        return false;
    }

    ///<summary>
    /// Write a log item to the DebugLog. This will write a log item if the _logFlag is 1, otherwise it will do nothing. This function
    /// is thread safe, because it uses locks to preserve exclusivity.
    ///</summary>
    ///<param name="reason">The reason that this message was generated.</param>
    ///<param name="msg">An item of arbitrary type that represents the message for this event.</param>
    private void DebugLog(string reason, object msg)
    {
      if (_logFlag != 1)
        return;

      // Each event records the time since the previous event, e.g. a previous tick of 1000 and a
      // current tick of 1250 give a dt of 250 via Utilities.TickDiff; the current values then
      // become the new baseline.
      int tickCount = Environment.TickCount;
      int lastTicks = _logLastTicks;
      double cpu = -1;
      // CPU is sampled only when CPU timing was enabled at Init; otherwise cpu stays -1 and the
      // cpu attribute is omitted.
      if (_logLastCpu >= 0)
        cpu = Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds;

      double lastCpu = _logLastCpu;

      _logLastTicks = tickCount;
      _logLastCpu = cpu;

      XmlDocument dom = XML.CreateNewXMLDocument();
      dom.LoadXml("<event/>");
      XmlElement root = dom.DocumentElement;

      DateTime dt = DateTime.Now;
      root.SetAttribute("time", dt.ToString("u", DateTimeFormatInfo.InvariantInfo));
      root.SetAttribute("reason", reason);
      root.SetAttribute("TickCount", (Conversions.ToString(tickCount)));
      root.SetAttribute("dt", Utilities.TickDiff(tickCount, lastTicks).ToString(System.Globalization.CultureInfo.InvariantCulture));

      if (cpu >= 0)
        root.SetAttribute("cpu", (cpu - lastCpu).ToString(System.Globalization.CultureInfo.InvariantCulture));

      string svalue = "";
      XmlNode nmsg = null;
      // A null message is logged as the text NULL, an XmlNode is written after the event element
      // instead of as an attribute, and anything else goes into the message attribute via
      // ToString.
      if (msg == null)
      {
        svalue = "NULL";
      }
      else
      {
        nmsg = msg as XmlNode;
        if (nmsg == null)
          svalue = msg.ToString();
      }

      if (nmsg == null)
        root.SetAttribute("message", svalue);

      // The session object serves as the lock, so requests sharing a session append to the file
      // one at a time.
      Monitor.Enter(CCO.SessionII);
      try
      {
        _logFlag = 0; //insure against recursion
        using (StreamWriter sw = new StreamWriter(logFilename, true))
        {
          sw.Write(root.OuterXml);
          sw.Write("\r\n");

          if (nmsg != null)
          {
            // Pretty mode writes the node indented by one character; otherwise it is written on a
            // single line.
            if (logprettyflag)
            {
              XmlTextWriter w = new XmlTextWriter(sw);
              w.Formatting = Formatting.Indented;
              w.Indentation = 1;
              nmsg.WriteTo(w);
              sw.Write("\r\n");
            }
            else
            {
              sw.Write(nmsg.OuterXml);
              sw.Write("\r\n");
            }
          }
        }
        _logFlag = 1;
      }
      finally
      {
        Monitor.Exit(CCO.SessionII);
      }
    }

    ///<summary>
    /// Check the operating parameters and return true if we should catch exceptions that occur during processing. This is
    /// here only for debugging, so that exceptions can be not caught without changing the application.
    ///</summary>
    private static bool startup_catchp()
    {
      bool catchp = true;
      try
      {
        // Only the exact, case-sensitive value "true", which is also the default, keeps catching
        // on; any other value turns it off, and a ServerConfigException leaves it on.
        if (0 == Operators.CompareString("true", Conversions.ToString(InnovatorApplication.GetOperatingParameter(null, "catch_exceptions", "true")), false))
          catchp = true;
        else
          catchp = false;
      }
      catch (ServerConfigException _)
      {/* probably best to silently ignore this. */
      }

      return catchp;
    }

    ///<summary>
    /// Emits the response document. This is called from the page_error function.
    ///</summary>
    private void innovatorserver_emit_response()
    {
      // Performance entries: elapsed ticks since Init and, when CPU timing is on, the processor
      // seconds used.
      if (DebugLogP())
      {
        DebugLog("performance", Utilities.TickDiff(Environment.TickCount, _startSoapTicks));
        if (_startSoapCpu >= 0)
          DebugLog("cputime", (Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds - _startSoapCpu));
      }
      CCO.ContextII.WriteTrace("Enter", "emit_response");
      // A missing or empty response document is only traced and logged; nothing is emitted.
      if (_responseDom == null)
      {
        CCO.ContextII.WriteTrace("emit_response", "NULL responseDom");
        if (DebugLogP())
          DebugLog("responseDom", "NULL");
      }
      else if (_responseDom.DocumentElement == null)
      {
        CCO.ContextII.WriteTrace("emit_response", "NULL responseDom.DocumentElement");
        if (DebugLogP())
          DebugLog("responseDom", "Empty");
      }
      else
      {
        // A non-zero fault is traced in readable form before the response is emitted.
        if (XML.HasNonZeroFault(_responseDom))
        {
          CCO.ContextII.WriteTrace("fault_details", XML.GetHumanReadableFaultMessage(_responseDom));
        }

        XMLResponse r = new XMLResponse(_responseDom);
        r.EmitResponse(CCO);
        if (DebugLogP())
          DebugLog("responseDom", _responseDom);

      }
      CCO.ContextII.WriteTrace("Exit", "emit_response");
    }

    ///<summary>
    /// OnInit.
    ///</summary>
    private void Page_OnInit(System.Object sender, System.EventArgs e)
    {
      CCO = new CallContext(Context);

      InnovatorServerContext.InitCurrent(CCO);

      // Created up front so Page_OnError has a document to write a fault into.
      _responseDom = XML.CreateNewXMLDocument();

      _startSoapTicks = Environment.TickCount;
      _logLastTicks = _startSoapTicks;
      string perflogflag = "";

      try
      {
        // A config error leaves the parameter empty, so CPU timing stays off.
        perflogflag = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "performance_logging", ""));
      }
      catch (ServerConfigException _)
      { /* silently ignore this */
      }

      if (0 == Operators.CompareString(perflogflag, "cpu", false))
      {
        _startSoapCpu = Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds;
      }

      // Seeds DebugLog's CPU baseline; a value of -1 here keeps CPU sampling off in DebugLog.
      _logLastCpu = _startSoapCpu;
    }

    ///<summary>
    /// OnError.
    ///</summary>
    ///<exception cref="InnovatorServerException"></exception>
    ///<exception cref="ThreadAbortException"></exception>
    ///<exception cref="Exception"></exception>
    private void Page_OnError(System.Object sender, System.EventArgs e)
    {
      // When catching is off, every catch branch rethrows and the exception leaves the page
      // unhandled.
      bool catchp = startup_catchp();
      try
      {
        Exception exception = Context.Error;
        // Rethrowing Context.Error lets the catch clauses below sort it by type.
        throw exception;
      }
      catch (InnovatorServerException ex)
      {
        if (!catchp)
          throw;
        // Server exceptions become a SOAP fault in the response document.
        ex.ToSoapFault(_responseDom);
        innovatorserver_emit_response();
      }
      catch (ThreadAbortException ex)
      {
        if (!catchp)
          throw;
        CCO.ContextII.WriteTrace("Exception", ex.Message);
        // Thread aborts are traced and always rethrown, never turned into a response.
        throw;
      }
      catch (Exception ex)
      {
        if (!catchp)
          throw;
        CCO.ContextII.WriteTrace("Exception", ex.Message);
        // Other exceptions become an error message tagged with "initialization" and the SOAP
        // action.
        XML.SetErrorMessage(_responseDom, ex, "initialization " + soap_action);
        innovatorserver_emit_response();
      }
      finally
      {
        // Runs on every path, including the rethrows, so the page's error is cleared.
        Context.ClearError();
      }
    }

    ///<summary>
    /// OnLoad.
    ///</summary>
    private void Page_OnLoad(System.Object sender, System.EventArgs e)
    {
    }

    ///<summary>
    /// OnUnload.
    ///</summary>
    private void Page_OnUnload(System.Object sender, System.EventArgs e)
    {
      // CCO is null if Init never ran.
      if (CCO != null)
      {
        CCO.Dispose();
      }
    }

    ///<summary>
    /// Constructor.
    ///</summary>
    public BaseHttpHandler()
    {
      this.Unload += new System.EventHandler(this.Page_OnUnload);
      this.Load += new System.EventHandler(this.Page_OnLoad);
      this.Error += new System.EventHandler(this.Page_OnError);
      this.Init += new System.EventHandler(this.Page_OnInit);
    }
  }
}
