/*
 * Before container items are deleted, finds the locators whose container_id is among the deleted
 * ids and deletes them under a temporarily granted File Administrators identity. It then passes
 * the distinct file ids those locators pointed to on to
 * DeleteFilesOrMoveUnderControlOfOrphanedFilesContainer. With no locators, it returns at once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Aras.Server.Core.Files;
using Aras.Server.Security;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	internal class FileContainerItemsOnBeforeDelete : CCProxy, IInternalMethod
	{
		internal FileContainerItemsOnBeforeDelete(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			var deleteItemEventArgs = ((OnBeforeDeleteEventArgs)eventData);
			var criteria = new ItemCriteria(CCO.ErrorLookup, "container_id", deleteItemEventArgs.IdList.ToArray());
			var dbConnection = CCO.DB.InnDatabase;
			var results = CommonFileMethods.GetInformationAboutFileContainerLocators(dbConnection, new[] { criteria });
			if (results.Eof)
			{
				return;
			}

			var ids = new string[results.RowsNumber];
			var filesIds = new List<string>();
			// Reads exactly RowsNumber rows from the current row; two locators for the same file
			// give two locator ids but only one file id.
			for (int i = 0; i <= results.RowsNumber - 1; i++)
			{
				ids[i] = Conversions.ToString(results["id"]);
				var fileId = Conversions.ToString(results["file_id"]);
				if (!filesIds.Contains(fileId))
				{
					filesIds.Add(fileId);
				}

				results.MoveNext();
			}

			var identity = Identity.GetByName("File Administrators");
			// RevokeIdentity in finally runs only when GrantIdentity returned true, and it runs
			// even if the delete throws.
			var ownPermissionGranted = Aras.Server.Security.Permissions.GrantIdentity(identity);
			try
			{
				CCO.DeleteItem.DeleteItem("FileContainerLocator", ids);
			}
			finally
			{
				if (ownPermissionGranted)
				{
					Aras.Server.Security.Permissions.RevokeIdentity(identity);
				}
			}

			CommonFileMethods.DeleteFilesOrMoveUnderControlOfOrphanedFilesContainer(CCO, filesIds);
		}

		#endregion
	}
}
