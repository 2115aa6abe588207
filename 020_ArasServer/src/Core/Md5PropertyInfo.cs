/*
 * Makes this property kind invisible to SQL. It is never selected, reading it from a record set
 * yields null, no XML element is created, and it adds nothing to the query.
 */
using System;
using System.Xml;

namespace Aras.Server.Core
{
	[Serializable]
	internal class Md5PropertyInfo : PropertyInfo
	{
		internal Md5PropertyInfo(IInnovatorDataSet rs) : base(rs)
		{
		}

		internal override bool CanBeSelectedFromDatabase()
		{
			return false;
		}

		protected internal override string ConvertCriteriaToSqlClause(ICache cache, IInnovatorDatabase innovatorDatabase, IUtilities utilities, string tableName, string condition, string value, string languageCode, InnovatorDBCommandParameterCollection dbCmdParams)
		{
			// Any search criterion on this property becomes the always-false predicate "1 = 0", so
			// a filter on it matches no rows.
			return "1 = 0";
		}

		internal override string GetValueFromRecordSet(ICache cache, IInnovatorDataSet rs, string columnAlias)
		{
			return null;
		}

		internal override System.Xml.XmlElement CreateXmlElement(CallContext cco, IInnovatorDataSet rs, bool selectIsEmpty, System.Xml.XmlElement parentElement, string columnAlias)
		{
			return null;
		}

		protected internal override void PopulateQueryDataInfo(string mainTableAlias, string columnAlias, QueryDataInfo queryDataInfo, ICache cache, IDatabase db, IErrorLookup errorLookup)
		{
		}
	}
}
