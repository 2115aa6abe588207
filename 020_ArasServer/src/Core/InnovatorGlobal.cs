/*
 * ASP.NET application handlers. Each session start kicks off replication queue processing and
 * conversion processing, then sets up the unhandled-error handler with the logs folder.
 * Application errors go to that handler, and session end logs the user off.
 */
using Aras.VisualBasic;
using Aras.VisualBasic.CompilerServices;
using System;

namespace Aras.Server.Core
{
	public class InnovatorGlobal : System.Web.HttpApplication
	{
		protected virtual void Session_Start()
		{
			Aras.Server.Replication.QueueProcessingThread.QueueProcessingMain(System.Web.HttpContext.Current);
			Aras.Server.Conversion.ConversionProcessingCycleManager.StartProcessingCycles(System.Web.HttpContext.Current);

			using (var cco = new CallContext(this.Context))
			{
				var folderPath = cco.Utilities.GetLogsFolderPath();
				Aras.Diagnostics.WebUnhandledErrorHandler.Init(folderPath, 7);
			}
		}

		protected void Application_Error(object sender, EventArgs e)
		{
			Aras.Diagnostics.WebUnhandledErrorHandler.GlobalHandler(sender, e);
		}

		protected virtual void Session_End()
		{
			// A session that never recorded a user, session id and database name has nothing to
			// log off.
			if ((Session["arasUSERID"] == null) || (Session["arasSESSID"] == null) || (Session["DatabaseName"] == null))
			{
				return;
			}

			using (var cco = new CallContext(this))
			{
				var sessIdKey = "aras_user_" + Conversions.ToString(Session["arasSESSID"]);
				// Logoff runs only while an application entry for this session still exists, after
				// the database globals are pointed at the session's database.
				if (cco.ApplicationII[sessIdKey] != null)
				{
					cco.DB.InitGlobalDBVariables(Conversions.ToString(Session["DatabaseName"]));
					cco.Permissions.Logoff(false, true);
				}
			}
		}
	}
}
