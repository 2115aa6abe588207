/*
 * Writes optional XML debug events to a per-session log file that can span several requests.
 * DebugLogSetup reads the debug_log operating parameters and either opens a new file with a
 * <LOGFILE> header or reuses the one recorded in the session. debuglog then appends one event per
 * call while _logFlag is 1. DebugLogEndUp counts requests and writes the closing tag at the limit
 * or after abandonment. The session entries logFlag, logFilename and logCounter are shared, and
 * every file write locks on the session object.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using Microsoft.VisualBasic;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    internal class Logger : ILogger
    {
        private IInnovatorSession session;
        private string _logFilename;
        private bool _sessionAbandoned;
        private int _startSoapTicks;
        /// <summary>
        /// Starts at -1, while _logLastCpu starts at 0. debuglog samples process CPU time only
        /// while log_last_cpu is non-negative.
        /// </summary>
        private double _startSoapCpu = -1;
        private int _logLastTicks;
        private double _logLastCpu;
        /// <summary>
        /// Holds -1 before setup, 0 when logging is off or a write is in progress, and 1 when
        /// debuglog may write.
        /// </summary>
        private int _logFlag = -1;
        private bool _logprettyflag;

        public int start_soap_ticks
        {
            get
            {
                return _startSoapTicks;
            }
            set
            {
                _startSoapTicks = value;
            }
        }

        public int log_last_ticks
        {
            get
            {
                return _logLastTicks;
            }
            set
            {
                _logLastTicks = value;
            }
        }

        public double start_soap_cpu
        {
            get
            {
                return _startSoapCpu;
            }
            set
            {
                _startSoapCpu = value;
            }
        }

        public double log_last_cpu
        {
            get
            {
                return _logLastCpu;
            }
            set
            {
                _logLastCpu = value;
            }
        }

        internal Logger(IInnovatorSession session)
        {
            this.session = session;
        }

        public void debuglog(string reason, object msg)
        {
            if (_logFlag != 1)
            {
                return;
            }

            var now = Environment.TickCount;
            var start = log_last_ticks;
            double cur = -1;

            // A negative log_last_cpu skips the sample and stores -1 back, so CPU timing stays off
            // until the property is set again. Starting from the initial 0, the first event
            // reports total process CPU seconds.
            if (log_last_cpu >= 0)
            {
                cur = Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds;
            }

            var start_cpu = log_last_cpu;
            log_last_ticks = now;
            log_last_cpu = cur;

            var xDoc = XML.CreateNewXMLDocument();
            xDoc.LoadXml("<event/>");
            var root = xDoc.DocumentElement;
            root.SetAttribute("time", DateTime.Now.ToString("u", DateTimeFormatInfo.InvariantInfo));
            root.SetAttribute("reason", reason);
            root.SetAttribute("TickCount", Conversions.ToString(now));
            root.SetAttribute("dt", Utilities.TickDiff(now, start).ToString(CultureInfo.InvariantCulture));
            if (cur >= 0)
            {
                root.SetAttribute("cpu", (cur - start_cpu).ToString(CultureInfo.InvariantCulture));
            }

            var messageText = "";
            System.Xml.XmlNode messageNode = null;
            if (msg == null)
            {
                messageText = "NULL";
            }
            else
            {
                // An XmlNode message is written after the event element as its own XML. Any other
                // object becomes the message attribute through ToString, and null becomes the text
                // NULL.
                messageNode = msg as System.Xml.XmlNode;
                if (messageNode == null)
                {
                    messageText = msg.ToString();
                }
            }
            if (messageNode == null)
            {
                root.SetAttribute("message", messageText);
            }

            lock (session)
            {
                // Setting the flag to 0 during the write makes any nested or concurrent debuglog
                // call on this instance return early. If the write throws, the flag stays 0 and
                // later calls log nothing.
                _logFlag = 0;
                using (var jDebugLog = new System.IO.StreamWriter(_logFilename, true))
                {
                    jDebugLog.Write(root.OuterXml);
                    jDebugLog.Write("\r\n");
                    if (messageNode != null)
                    {
                        if (_logprettyflag)
                        {
                            var w = new System.Xml.XmlTextWriter(jDebugLog);
                            w.Formatting = System.Xml.Formatting.Indented;
                            w.Indentation = 1;
                            messageNode.WriteTo(w);
                            jDebugLog.Write("\r\n");
                        }

                        else
                        {
                            jDebugLog.Write(messageNode.OuterXml);
                            jDebugLog.Write("\r\n");
                        }
                    }
                    _logFlag = 1;
                }
            }
        }

        internal void DebugLogSetup()
        {
            string logFlagStr = Conversions.ToString(InnovatorApplication.GetOperatingParameter(session, "debug_log_flag", "false"));
            var logPrefixStr = Conversions.ToString(InnovatorApplication.GetOperatingParameter(session, "debug_log_prefix", ""));
            _logFlag = 0;

            // This comparison is case-sensitive, unlike debug_log_flag below, which is lower-cased
            // first. Only the exact text 'true' turns pretty printing on.
            if (Operators.CompareString(Conversions.ToString(InnovatorApplication.GetOperatingParameter(session, "debug_log_pretty", "false")), "true", false) == 0)
            {
                _logprettyflag = true;
            }

            else
            {
                _logprettyflag = false;
            }

            if (Operators.CompareString(Strings.LCase(logFlagStr), "true", false) != 0)
            {
                return;
            }

            // An empty prefix turns logging off even when the flag is true, leaving _logFlag at 0.
            if (Operators.CompareString(logPrefixStr, "", false) == 0)
            {
                return;
            }

            lock (session)
            {
                // The first request of a session creates the file and records it in the session.
                // Later requests reuse logFlag and logFilename from there, so one file collects
                // events from many requests until DebugLogEndUp closes it.
                if (session["logFlag"] == null)
                {
                    _logFilename = logPrefixStr + GenerateLogFileName();

                    using (var jDebugLog = new System.IO.StreamWriter(_logFilename, true))
                    {
                        jDebugLog.Write("<LOGFILE>");
                        jDebugLog.Write("\r\n");
                        _logFlag = 1;
                        session["logFlag"] = 1;
                        session["logFilename"] = _logFilename;
                        session["logCounter"] = 0;
                    }
                }

                else
                {
                    _logFlag = Conversions.ToInteger(session["logFlag"]);
                    _logFilename = Conversions.ToString(session["logFilename"]);
                }
            }
        }

        internal void DebugLogEndUp()
        {
            if (_logFlag != 1)
            {
                return;
            }

            var lLogLimit = Conversions.ToInteger(InnovatorApplication.GetOperatingParameter(session, "debug_log_limit", "-1"));
            // With no positive debug_log_limit, the file closes only when the session is
            // abandoned, and the counter does not advance.
            if (!_sessionAbandoned && lLogLimit <= 0)
            {
                return;
            }

            lock (session)
            {
                int lCounter = checked(Conversions.ToInteger(session["logCounter"]) + 1);
                // With a limit of 3, the counter passes 1 and 2 without effect, and the third
                // request writes </LOGFILE>. Clearing session logFlag makes the next DebugLogSetup
                // start a new file and reset the counter. The increment is checked, so overflow
                // throws.
                if (_sessionAbandoned || lCounter >= lLogLimit)
                {
                    session["logFlag"] = null;
                    using (var jDebugLog = new System.IO.StreamWriter(_logFilename, true))
                    {
                        jDebugLog.Write("</LOGFILE>");
                        jDebugLog.Write("\r\n");
                    }
                }

                session["logCounter"] = lCounter;
            }
        }

        public bool debuglogp()
        {
            return _logFlag == 1;
        }

        /// <summary>
        /// Abandons the session only once. The flag it sets makes DebugLogEndUp close the file
        /// whatever the limit.
        /// </summary>
        public void session_abandon()
        {
            if (_sessionAbandoned)
            {
                return;
            }

            session.Abandon();
            _sessionAbandoned = true;
        }

        private string GenerateLogFileName()
        {
            var now = DateTime.Now;
            // Combines a local timestamp down to hundredths of a second with the session id.
            // DebugLogSetup prefixes the result with debug_log_prefix.
            return now.ToString("yyyy-MM-dd-HH-mm-ss-ff", DateTimeFormatInfo.InvariantInfo) + "-" + session.ArasSessionId + ".xml";
        }

    }
}
