/*
 * Runs the default File get under a temporarily granted SecureMessageReaderWriter identity and,
 * when the result holds a fault, rethrows it as an exception. Before throwing, it looks in the
 * SOAP Fault detail for the discover-permission subquery that FileOnBeforeGet adds and cuts that
 * text out. A fault without a detail element is thrown unchanged.
 */
using System;
using Aras.Server.Security;

namespace Aras.Server.Core
{
	internal class FileOnGet : CCProxy, IInternalMethod
	{
		internal FileOnGet(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			var args = (Aras.Server.Core.OnGetEventArgs)eventData;
			Identity identity = null;
			bool ownPermissionGranted = false;
			try
			{
				identity = Identity.GetByName("SecureMessageReaderWriter");
				// RevokeIdentity runs in finally only when GrantIdentity returned true, so the
				// grant is undone even if BaseGetItem throws.
				ownPermissionGranted = Aras.Server.Security.Permissions.GrantIdentity(identity);
				args.BaseGetItem(outDom);
			}
			finally
			{
				if (ownPermissionGranted)
				{
					Aras.Server.Security.Permissions.RevokeIdentity(identity);
				}
			}

			if (!XML.HasAnyFault(outDom))
			{
				return;
			}

			var faultStringNode = outDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Fault' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/detail");
			if (faultStringNode == null)
			{
				throw new InnovatorServerException(outDom);
			}

			string faultDetail = faultStringNode.InnerXml;
			// remove possible access expression string from exception details
			if (faultDetail.Contains("SELECT DISTINCT filerecord.ID"))
			{
				// The subquery's > characters are turned into &gt; before matching, because
				// InnerXml returns text with > escaped that way; without this the Replace would
				// match nothing.
				faultStringNode.InnerXml = faultDetail.Replace("(SELECT DISTINCT filerecord.ID \n FROM   innovator.[FILE] AS filerecord \n        INNER JOIN innovator.[FileContainerLocator] locator \n                ON filerecord.id = locator.file_id \n        LEFT OUTER JOIN innovator.[FileContainerItems] container \n                          ON locator.container_type_id = container.itemtype AND locator.container_id = container.id \n WHERE  (SELECT p \n         FROM   innovator.[GetDiscoverPermissions]('can_discover', container.permission_id, container.created_by_id, container.managed_by_id, container.owned_by_id, container.team_id, @$t_iden_list_2, @$t_ip_addr_3, @$t_cur_user_id_4, @$Crtr, @$Mngr, @$Ownr)) \n         >= 1 )".Replace(">", "&gt;"), string.Empty);
			}

			throw new InnovatorServerException(outDom);
		}

		#endregion
	}
}
