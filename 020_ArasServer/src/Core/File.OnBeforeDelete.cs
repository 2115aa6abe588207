/*
 * Before Files are deleted, deletes their container locators, selected by a file_id IN criteria
 * built from the ids being deleted.
 */
using System;
using System.Linq;
using Aras.Server.Core.Files;

namespace Aras.Server.Core
{
	internal class FileOnBeforeDelete : CCProxy, IInternalMethod
	{
		internal FileOnBeforeDelete(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			OnBeforeDeleteEventArgs args = (OnBeforeDeleteEventArgs)eventData;
			// Single quotes inside each id are doubled, so ids A and B'C give file_id IN
			// ('A','B''C').
			var criteria = "file_id IN ('" + string.Join("','", args.IdList.Select(id => id == null ? null : id.Replace("'", "''"))) + "')";
			CommonFileMethods.DeleteFileContainerLocator(CCO.DeleteItem, criteria);
		}

		#endregion
	}
}
