using System;
using System.IO;
using System.Web;

namespace Aras.Diagnostics
{
	/// <summary>
	/// The web application's side of UnhandledErrorHandler: it names the logs folder and logs
	/// the errors that no page handled.
	/// </summary>
	public static class WebUnhandledErrorHandler
	{
		/// <summary>
		/// Later reports go to logsFolder, and it keeps the log files of the last given number of
		/// days, today included.
		/// </summary>
		public static void Init(string logsFolder, int days)
		{
			UnhandledErrorHandler.LogsFolder = logsFolder;
			if (!Directory.Exists(logsFolder))
			{
				return;
			}
			string oldest = Path.GetFileName(UnhandledErrorHandler.GetLogFilePath(DateTime.Now.Date.AddDays(1 - days)));
			foreach (string file in Directory.GetFiles(logsFolder, UnhandledErrorHandler.LogFilePrefix + "*.log"))
			{
				// The names hold the day as yyyy-MM-dd, so they sort by date.
				if (string.CompareOrdinal(Path.GetFileName(file), oldest) < 0)
				{
					try
					{
						File.Delete(file);
					}
					catch (IOException)
					{
					}
				}
			}
		}

		/// <summary>
		/// The application's Error event handler: logs the request's last error.
		/// </summary>
		public static void GlobalHandler(object sender, EventArgs e)
		{
			Exception exception = ((HttpApplication)sender).Server.GetLastError();
			if (exception != null)
			{
				UnhandledErrorHandler.HandleException(exception);
			}
		}
	}
}
