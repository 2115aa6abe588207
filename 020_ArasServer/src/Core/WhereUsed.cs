/*
 * Answers where-used requests for items. GetItemWhereUsed reads the type attribute of the request
 * item and hands the request and response documents to the implementation that
 * WhereUsedImplementationFactory picks for that type. GetPropertiesByDataSource runs a SQL query
 * listing properties whose data source is one of the given item type ids, together with details of
 * the item type that owns each property.
 */
using System.Collections.Generic;
using System.Xml;

namespace Aras.Server.Core
{
	internal class WhereUsed
	{
		private Cache _cache;
		private IErrorLookup _errorLookup;
		private XmlProxy _xmlProxy;
		private IVariables _variables;

		internal WhereUsed(Cache cache, IErrorLookup errorLookup, XmlProxy xmlproxy, IVariables variables)
		{
			_cache = cache;
			_errorLookup = errorLookup;
			_xmlProxy = xmlproxy;
			_variables = variables;
		}

		internal static InnovatorDataSet GetPropertiesByDataSource(InnovatorDatabase connection, string addItemTypeProps, IList<string> allTypeIds, IErrorLookup errorLookup)
		{
			// Turns the id list into a SQL condition on p.[DATA_SOURCE]. The criteria object is
			// added to the parameter collection below, so its values are bound rather than written
			// into the text.
			ItemCriteria criteria = new ItemCriteria(
				errorLookup, "p.[DATA_SOURCE]", allTypeIds);

			// addItemTypeProps is inserted directly after i.[IMPLEMENTATION_TYPE] in the select
			// list, so a non-empty value has to begin with a comma, as in ', i.[NAME]'.
			string sql = "\r\n" +
						 "SELECT p.[NAME] AS [PROP_NAME], \r\n" +
						 "       i.[INSTANCE_DATA], \r\n" +
						 "       i.[IMPLEMENTATION_TYPE] " + addItemTypeProps + "\r\n" +
						 "FROM   " + connection.GetTableName("Property") + " p INNER JOIN \r\n" +
						 "       " + connection.GetTableName("ItemType") + " i ON p.[SOURCE_ID] = i.[ID] \r\n" +
						 "WHERE  " + criteria.SqlClause + "\r\n" +
						 "       AND p.[NAME] NOT IN (@p1, @p2, @p3, @p4, @p5) \r\n" +
						 "       AND i.[IMPLEMENTATION_TYPE] <> @polymorphic \r\n";

			// Rows are ordered by item type name and then property id, so the properties of one
			// item type come out together.
			sql += "ORDER BY i.[NAME], p.[ID]";

			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add(criteria);
			parameters.Add("@polymorphic", InnovatorDataType.string_, "polymorphic");
			// These five property names are left out of the result, and item types whose
			// implementation type is 'polymorphic' are skipped.
			parameters.Add("@p1", InnovatorDataType.string_, "source_id");
			parameters.Add("@p2", InnovatorDataType.string_, "id");
			parameters.Add("@p3", InnovatorDataType.string_, "config_id");
			parameters.Add("@p4", InnovatorDataType.string_, "related_id");
			parameters.Add("@p5", InnovatorDataType.string_, "propertytype_id");

			return connection.ExecuteSelectCommand(sql, parameters);
		}

		internal void GetItemWhereUsed(InnovatorDatabase connection, XmlDocument itemDom, XmlDocument responseDom)
		{
			if (itemDom == null) throw new System.ArgumentNullException("itemDom");
			if (responseDom == null) throw new System.ArgumentNullException("responseDom");

			XmlElement xNode = _xmlProxy.GetNotNullRequestItem(itemDom);

			// Only the type attribute chooses the implementation; when the attribute is absent,
			// GetAttribute returns an empty string.
			string itemTypeName = xNode.GetAttribute("type");

			IWhereUsedImplementation impl = WhereUsedImplementationFactory.GetWhereUsedImplementation(itemTypeName, _cache,
				_errorLookup, _xmlProxy, _variables);
			impl.GetWhereUsed(itemDom, responseDom, connection);
		}
	}
}
