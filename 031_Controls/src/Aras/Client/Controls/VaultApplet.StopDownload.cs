using System;
using Aras.Diagnostics;
using Aras.Utils;

namespace Aras.Client.Controls
{
	public partial class VaultApplet
	{
		/// <summary>
		/// Aborts the downloads under way in this process; each one then ends with its abort message
		/// as the last error.
		/// </summary>
		public void StopDownload()
		{
			try
			{
				FileDownload.StopAll();
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}
	}
}
