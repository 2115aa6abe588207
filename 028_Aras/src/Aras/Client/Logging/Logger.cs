/*
 * Writes colored, timestamped debug lines to the console, and Conditional("DEBUG") removes every
 * call from builds of calling code that do not define DEBUG. The formatting overload formats the
 * message, prefixes the time, picks a color from the severity and restores the previous console
 * color afterwards.
 */
#define CODE_ANALYSIS

#region Using Directives

using System;
using System.Diagnostics;
using System.Globalization;
using System.Diagnostics.CodeAnalysis;

#endregion

namespace Aras.Client.Logging
{
	internal static class Logger
	{
		#region Internal Classes

		/// <summary>
		/// Each value maps to one console color in GetLogEntryColor.
		/// </summary>
		public enum Severity
		{
			None  = 0x00,
			Event = 0x01,
			Error = 0x02, // Red
			Debug = 0x03
		}

		#endregion

		#region Public Methods

		[SuppressMessage("Microsoft.Performance", "CA1811")]
		[Conditional("DEBUG")]
		public static void WriteToLog(String message)
		{
		}

		[SuppressMessage("Microsoft.Performance", "CA1811")]
		[Conditional("DEBUG")]
		public static void WriteToLog(Severity severity, String message, params Object[] parameters)
		{
			// Placeholders in message are filled with InvariantCulture; a placeholder index past
			// the parameters throws FormatException.
			String logMessage = String.Format(
				CultureInfo.InvariantCulture,
				message,
				parameters);
			// The timestamp is prepended to the already formatted text, which is passed as a
			// parameter and is not formatted a second time here.
			Write(severity, String.Format(
				CultureInfo.InvariantCulture,
				"{0} -> {1}", DateTime.Now, logMessage));
		}

		[SuppressMessage("Microsoft.Performance", "CA1811")]
		[Conditional("DEBUG")]
		public static void WriteToLog(String message, params Object[] parameters)
		{
		}

		#endregion

		#region Private Properties

		private static ConsoleColor GetLogEntryColor(Severity severity)
		{
			switch (severity)
			{
				case Severity.None:
					return ConsoleColor.DarkGray;
				case Severity.Event:
					return ConsoleColor.Green;
				case Severity.Error:
					return ConsoleColor.Red;
				case Severity.Debug:
					return ConsoleColor.Cyan;
				// A value outside the four named members, for example (Severity)4, throws here.
				default:
					throw new ArgumentException(String.Format(
						CultureInfo.InvariantCulture,
						"Unknown severity: '{0}'", severity));
			}
		}

		#endregion

		#region Private Methods

		private static void Write(Severity severity, String message)
		{
			ConsoleColor origin = Console.ForegroundColor;
			Console.ForegroundColor = GetLogEntryColor(severity);
			Console.WriteLine(message);
			// Restoring the color keeps later console output in its previous color.
			Console.ForegroundColor = origin;
		}

		#endregion
	}
}
