/*
 * Adds a discover-permission filter to File get requests from callers who are neither in File
 * Administrators nor holders of the root identity; those callers pass through unchanged. For
 * everyone else, any id or idlist attribute is moved into an id child element with condition "in".
 * A second id child then carries a SQL subquery that picks file ids whose locator's container
 * passes the can_discover check with a result of at least 1. FileOnGet strips this same subquery
 * text from fault details.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Aras.Server.Security;

namespace Aras.Server.Core
{
	internal class FileOnBeforeGet : CCProxy, IInternalMethod
	{
		internal FileOnBeforeGet(CallContext callContext) : base(callContext) { }
		#region IInternalMethod Members

		public void Main(System.Xml.XmlDocument inDom, System.Xml.XmlDocument outDom, object eventData)
		{
			if (Aras.Server.Security.Permissions.Current.IdentitiesList.Contains(SysIdentities.File_Administrators) || Permissions.UserHasRootIdentityInternal())
			{
				return;
			}

			string idFromItem = string.Empty;
			// id is read first and idlist second, so when both are set the idlist value is the one
			// kept.
			ClearItem(inDom, "id", ref idFromItem);
			ClearItem(inDom, "idlist", ref idFromItem);
			if (!string.IsNullOrEmpty(idFromItem))
			{
				// For id X this appends an id element with condition "in" and text X.
				CreateAndAppendNode(inDom, new Dictionary<string, string> { { "condition", "in" } }, idFromItem);
			}

			CreateAndAppendNode(inDom, new Dictionary<string, string> { { "condition", "in" } }, "(SELECT DISTINCT filerecord.ID \n FROM   innovator.[FILE] AS filerecord \n        INNER JOIN innovator.[FileContainerLocator] locator \n                ON filerecord.id = locator.file_id \n        LEFT OUTER JOIN innovator.[FileContainerItems] container \n                          ON locator.container_type_id = container.itemtype AND locator.container_id = container.id \n WHERE  (SELECT p \n         FROM   innovator.[GetDiscoverPermissions]('can_discover', container.permission_id, container.created_by_id, container.managed_by_id, container.owned_by_id, container.team_id, @$t_iden_list_2, @$t_ip_addr_3, @$t_cur_user_id_4, @$Crtr, @$Mngr, @$Ownr)) \n         >= 1 )");
		}

		/// <summary>
		/// A non-empty attribute is copied into idFromItem, and the item's id property is then
		/// removed, even when the attribute is idlist. The attribute itself is removed whether or
		/// not it had a value.
		/// </summary>
		private static void ClearItem(XmlDocument inDom, string attribute, ref string idFromItem)
		{
			if (!string.IsNullOrEmpty(inDom.DocumentElement.GetAttribute(attribute)))
			{
				idFromItem = inDom.DocumentElement.GetAttribute(attribute);
				XML.RemoveItemProperty(inDom.DocumentElement, "id");
			}

			inDom.DocumentElement.RemoveAttribute(attribute);
		}

		private static void CreateAndAppendNode(XmlDocument inDom, Dictionary<string, string> attributes, string value)
		{
			XmlElement modifiedNode = CreateNewNode(inDom, "id", attributes);
			modifiedNode.InnerText = value;
			inDom.DocumentElement.AppendChild(inDom.ImportNode(modifiedNode, true));
		}

		private static XmlElement CreateNewNode(XmlDocument inDom, string name, Dictionary<string, string> attributes)
		{
			XmlElement node = inDom.CreateElement(name);
			foreach (var attribute in attributes)
			{
				node.SetAttribute(attribute.Key, attribute.Value);
			}

			return node;
		}

		#endregion
	}
}
