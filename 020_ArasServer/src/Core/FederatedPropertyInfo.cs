/*
 * Describes a property with no stored column. It reports that it cannot be selected from the
 * database and adds nothing to query data info. It turns any search condition into an empty SQL
 * clause and answers false to copying. It produces no value, item object content or XML element
 * from a record set.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class FederatedPropertyInfo : PropertyInfo
    {
        internal FederatedPropertyInfo(IInnovatorDataSet rs) : base(rs)
        {
        }

        internal override bool CanBeSelectedFromDatabase()
        {
            return false;
        }

        protected internal override bool OnCopy(OnPropertyCopyEventData copyEventData, ref string propertyNewValue)
        {
            // propertyNewValue is never assigned, so the caller's string is unchanged.
            return false;
        }

        /// <summary>
        /// Left empty so that nothing for this property is added to the query data info.
        /// </summary>
        protected internal override void PopulateQueryDataInfo(string tableName, QueryDataInfo queryDataInfo, ICache cache, IDatabase db, IErrorLookup errorLookup)
        {
        }

        protected internal override string ConvertCriteriaToSqlClause(ICache cache, IInnovatorDatabase innovatorDatabase, IUtilities utilities, string tableName, string condition, string value, string languageCode, InnovatorDBCommandParameterCollection dbCmdParams)
        {
            // The result is an empty string rather than null, so a caller that concatenates
            // clauses receives no text for this property.
            return "";
        }

        /// <summary>
        /// Left empty, so the item object gets nothing for this property from the record set.
        /// </summary>
        internal override void PropertyValueToItemObject(ItemObject itemObj, CallContext cco, DataSetReaderOptions options, GetItemProxy.SelectedColumnInfo columnInfo, InnovatorDataSet rs, ItemTypeInfo itemType, string prop_name)
        {
        }
        internal override XmlElement CreateXmlElement(CallContext cco, IInnovatorDataSet rs, bool selectIsEmpty, XmlElement parentElement, string columnAlias)
        {
            // No XML element is built from the record set, even when selectIsEmpty is false.
            return null;
        }

        internal override string GetValueFromRecordSet(ICache cache, IInnovatorDataSet rs, string columnAlias)
        {
            return null;
        }

        internal override XmlElement XmlElement(XmlElement parentNode, string name, bool doAppendIfNotExists, bool setDefaultLang4MlStringElements)
        {
            // Returns null instead of locating or creating a child element, whatever
            // doAppendIfNotExists says.
            return null;
        }
    }
}
