using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace Aras.Diagnostics
{
	/// <summary>
	/// Reports exceptions to a log file in the logs folder, one file a day. The folder is the
	/// temp folder until WebUnhandledErrorHandler.Init names another.
	/// </summary>
	public static class UnhandledErrorHandler
	{
		internal const string LogFilePrefix = "UnhandledErrors_";
		private static readonly object SyncRoot = new object();
		private static string _logsFolder = Path.GetTempPath();
		private static bool _threadHandlerAttached;

		internal static string LogsFolder
		{
			get { return _logsFolder; }
			set { _logsFolder = value; }
		}

		/// <summary>
		/// Every control calls this from its static constructor; the handler is attached once.
		/// </summary>
		public static void AttachThreadExceptionHandler()
		{
			lock (SyncRoot)
			{
				if (!_threadHandlerAttached)
				{
					Application.ThreadException += OnThreadException;
					_threadHandlerAttached = true;
				}
			}
		}

		private static void OnThreadException(object sender, ThreadExceptionEventArgs e)
		{
			HandleException(e.Exception);
		}

		/// <summary>
		/// Appends the exception, with its inner exceptions and stack, to today's log file. The
		/// callers report and then rethrow, so a log that can't be written is skipped.
		/// </summary>
		public static void HandleException(Exception exception)
		{
			DateTime now = DateTime.Now;
			string entry = string.Format(CultureInfo.InvariantCulture, "{0:yyyy-MM-dd HH:mm:ss.fff} [{1}]{2}{3}{2}{2}",
				now, Thread.CurrentThread.ManagedThreadId, Environment.NewLine, exception);
			lock (SyncRoot)
			{
				try
				{
					Directory.CreateDirectory(_logsFolder);
					File.AppendAllText(GetLogFilePath(now), entry, Encoding.UTF8);
				}
				catch (IOException)
				{
				}
				catch (UnauthorizedAccessException)
				{
				}
			}
		}

		internal static string GetLogFilePath(DateTime day)
		{
			return Path.Combine(_logsFolder, LogFilePrefix + day.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) + ".log");
		}
	}
}
