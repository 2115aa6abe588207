/*
 * Provides console logging for debug builds only. Every WriteToLog overload is marked
 * Conditional("DEBUG"), so calls disappear from callers compiled without DEBUG. Only the severity
 * overload writes anything: it formats the message and passes it to Write, which colors the line
 * by severity.
 */
using System;
using System.Globalization;
using System.Diagnostics;

namespace Aras.Client.Logging
{
    internal static class Logger
    {
        public enum Severity
        {
            None,
            Event,
            Error,
            Debug
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811")]
        [Conditional("DEBUG")]
        public static void WriteToLog(string message)
        {
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811")]
        [Conditional("DEBUG")]
        public static void WriteToLog(Logger.Severity severity, string message, params object[] parameters)
        {
            // message is a composite format string, so literal braces must be doubled; the
            // timestamp is the current culture's text for DateTime.Now.
            string formattedMessage = String.Format(CultureInfo.InvariantCulture, message, parameters);
            Logger.Write(severity, DateTime.Now + " -> " + formattedMessage);
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811")]
        [Conditional("DEBUG")]
        public static void WriteToLog(string message, params object[] parameters)
        {
        }

        /// <summary>
        /// Maps each defined severity to a console color; an undefined value such as (Severity)7
        /// throws ArgumentException.
        /// </summary>
        private static ConsoleColor GetLogEntryColor(Logger.Severity severity)
        {
            switch (severity)
            {
                case Logger.Severity.None: return ConsoleColor.DarkGray;
                case Logger.Severity.Event: return ConsoleColor.Green;
                case Logger.Severity.Error: return ConsoleColor.Red;
                case Logger.Severity.Debug: return ConsoleColor.Cyan;
                default: throw new ArgumentException(String.Format(CultureInfo.InvariantCulture, "Unknown severity: '{0}'", severity));
            }
        }

        private static void Write(Logger.Severity severity, string message)
        {
            // Saves the previous foreground color so that it can be restored after the line is
            // written.
            ConsoleColor defaultConsoleColor = Console.ForegroundColor;
            Console.ForegroundColor = Logger.GetLogEntryColor(severity);
            Console.WriteLine(message);
            Console.ForegroundColor = defaultConsoleColor;
        }
    }
}
