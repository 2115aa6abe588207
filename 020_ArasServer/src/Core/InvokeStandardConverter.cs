/*
 * Starts a file conversion for a Conversion Task without waiting for it to finish. The request
 * item becomes a ConversionTask, a database query picks a conversion server and its impersonation
 * user, and BeginConvert sends the task XML to that server while the method returns a copy of the
 * request item at once. When the conversion ends, ConvertCallback collects the outcome, and
 * HandleConversionResult logs back in as the requesting user and hands the outcome to the task's
 * OnConvertCompleted. Errors from either step go to UnhandledErrorHandler.
 */
using System;
using System.Xml;
using Aras.Diagnostics;
using Aras.ConversionFramework.Proxy;
using Aras.ConversionFramework.Models;
using System.Data;
using Aras.IOM;
using Aras.VisualBasic.CompilerServices;
using IServerConnection = Aras.IOM.IServerConnection;

namespace Aras.Server.Core
{
	internal class InvokeStandardConverter : CCProxy, IInternalMethod
	{
		internal InvokeStandardConverter(CallContext callContext): base(callContext)
		{
		}
		
		private void IInternalMethod_Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			XmlElement notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);

			IOMConnection iomConnection = new IOMConnection(CCO);
			Innovator innovator = new Innovator(iomConnection);

			// Wrapping the request DOM in an Item lets ConversionTask read its properties,
			// including the ID checked below.
			Item tempItem = innovator.newItem();
			tempItem.dom = inDom;
			tempItem.node = notNullRequestItem;
			
			var conversionTask = new ConversionTask{Item = tempItem};
			
			if(string.IsNullOrEmpty(conversionTask.ID))
			{
				throw new InvalidOperationException(CCO.ErrorLookup.Lookup("Conversion_ConversionTaskIDPropertyIsNullOrEmpty"));
			}

			var paarams = new InnovatorDBCommandParameterCollection();
			// Finds servers whose converter types include the rule's converter type and that have
			// a priority entry for the location holding the file's highest version. The query also
			// returns the server's impersonation user's login and password, and orders the rows by
			// that priority's SORT_ORDER.
			string sqlClase =
				"SELECT cserver.NAME NAME, cserver.id ID, cserver.URL URL, usr.LOGIN_NAME USERNAME, usr.PASSWORD PASSWORD FROM CONVERSIONSERVER cserver"
				+ Environment.NewLine +
				"INNER JOIN CONVERSIONTASK ctask ON ctask.id = @taskID"
				+ Environment.NewLine +
				"INNER JOIN CONVERSIONRULE crule ON crule.id = ctask.RULE_ID"
				+ Environment.NewLine +
				"INNER JOIN CONVERSIONSERVERCONVERTERTYPE cserverctype ON cserverctype.RELATED_ID = crule.CONVERTER_TYPE AND cserver.ID = cserverctype.SOURCE_ID"
				+ Environment.NewLine +
				"INNER JOIN LOCATED filelocated ON filelocated.SOURCE_ID = ctask.FILE_ID AND filelocated.FILE_VERSION = (SELECT MAX(FILE_VERSION) FROM LOCATED WHERE SOURCE_ID = ctask.FILE_ID)"
				+ Environment.NewLine +
				"INNER JOIN CONVERSIONSERVERPRIORITY cpriority ON cpriority.SOURCE_ID = filelocated.RELATED_ID AND cserver.ID = cpriority.RELATED_ID"
				+ Environment.NewLine +
				"INNER JOIN [USER] usr ON usr.ID = cserver.IMPERSONATION_USER_ID"
				+ Environment.NewLine +
				"ORDER BY cpriority.SORT_ORDER";

			paarams.Add("taskID", InnovatorDataType.item_, conversionTask.ID);

			InnovatorDataSet idsDataSet = null;
			idsDataSet = CCO.DB.InnDatabase.ExecuteSelectCommand(sqlClase, paarams, DbAccessSecurityLevel.Md5ReadEnabled);

			// No matching row means no server is set up for this file, and the error reports the
			// task id and the converter type name.
			if(!idsDataSet.HasRows)
			{
				throw new InvalidOperationException(CCO.ErrorLookup.Lookup("Conversion_MissedConversionServer", conversionTask.ID, conversionTask.Rule.ConverterType.Name));
			}

			var serviceUrl = CCO.Utilities.TransformUrl(Conversions.ToString(idsDataSet["URL"]), CCO.ContextII.ServerVariables, false);
			var userName = Conversions.ToString(idsDataSet["USERNAME"]);
			var userPassword = Conversions.ToString(idsDataSet["PASSWORD"]);
			var dataBase = CCO.DB.DatabaseName;

			using (var callback = new ConversionService(serviceUrl, dataBase, userName, userPassword))
			{
				// These are the requesting user's credentials, not the impersonation user's, so
				// the completion is handled as the user who started the task.
				var asyncState = new AsyncResultData(CCO.Variables.GetLoginName(),
				                                     CCO.Variables.GetUserPassword(),
				                                     dataBase,
				                                     CCO.ContextII.Url,
				                                     callback.EndConvert,
				                                     inDom);

				callback.BeginConvert(conversionTask.Item.node.OuterXml, ConvertCallback, asyncState);
			}

			// The response holds only the request item, because the conversion outcome is not
			// known yet.
			var ret = XML.MakeBordersImplementation(outDom);

			ret.AppendChild(outDom.ImportNode(notNullRequestItem, true));
		}
		void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
		{
			IInternalMethod_Main(inDom, outDom, eventData);
		}
		
		/// <summary>
		/// Reports the result back whether the conversion succeeded or failed. After a failure has
		/// been reported, the exception is passed to the unhandled error handler.
		/// </summary>
		private void ConvertCallback(IAsyncResult ar)
		{

			// EndConvert is reached through the stored delegate, so its results or its thrown
			// error come from the same service call that was begun.
			var asyncState = (AsyncResultData) ar.AsyncState;
			var endConvertCallback = asyncState.ServiceClientCallback;

			try
			{
				var conversionResults = endConvertCallback(ar);
				HandleConversionResult(asyncState, new ConversionResult(conversionResults));
			}
			catch (Exception ex)
			{
				HandleConversionResult(asyncState, new ConversionResult(ex));
				UnhandledErrorHandler.HandleException(ex);
			}
		}
		
		void HandleConversionResult(AsyncResultData asyncState, ConversionResult result)
		{
			// Opens a new HTTP session to the server URL recorded at the start, as the requesting
			// user. The finally block logs it out even if building the task or running the
			// completion handler fails.
			var httpServerConnection = IomFactory.CreateHttpServerConnection(asyncState.Url, asyncState.DataBase, asyncState.UserName, asyncState.UserPassword);
			httpServerConnection.Login(); 
			try
			{
				var innovator = IomFactory.CreateInnovator(httpServerConnection);
				var inDom = asyncState.ItemData;
				var notNullRequestItem = CCO.XML.GetNotNullRequestItem(inDom);

				Item tempItem = innovator.newItem();
				tempItem.dom = inDom;
				tempItem.node = notNullRequestItem;

				// The task is rebuilt from the stored request document because this callback may
				// run after the original request has returned.
				var conversionTask = new ConversionTask{Item = tempItem};
				var onConvertCompleted = new OnConvertCompleteHandler(conversionTask.OnConvertCompleted);

				// The completion handler is waited for before the logout below. Its exceptions reach
				// ConvertCompletedCallback through EndInvoke.
				ConvertCompletedCallback(onConvertCompleted.BeginInvoke(result, null, onConvertCompleted));
			}
			finally
			{
				httpServerConnection.Logout();
			}
		}
		
		/// <summary>
		/// EndInvoke both waits for OnConvertCompleted and rethrows any exception it raised, which
		/// is logged here instead of escaping the callback.
		/// </summary>
		private void ConvertCompletedCallback(IAsyncResult result)
		{
			var onConvertCompleted = (OnConvertCompleteHandler)result.AsyncState;
			
			try
			{
				onConvertCompleted.EndInvoke(result);
			}
			catch (Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
			}
		}
		
		delegate void OnConvertCompleteHandler(ConversionResult result);
	}
}
