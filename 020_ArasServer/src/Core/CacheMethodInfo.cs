/*
 * Holds one Method item's id, name, type, code, checksum, execution identity and localized
 * timestamp as a serializable cache entry. Create runs a parameterized SELECT on the Method table
 * and hands the row set to the private constructor, which derives the checksum and timestamp
 * itself. The internal constructor instead takes every value ready-made. ToXml turns the entry
 * into an Item element, and GetGuidsItemDependsOn ties the entry to the method's own id as its
 * cache dependency. Only TreatWarningsAsErrors can change after construction.
 */
using System;
using System.Xml;
using Aras.I18NUtils;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    [Serializable()]
    public class CacheMethodInfo : Aras.IOME.ICacheable
    {
        private readonly string _id;
        private readonly string _name;
        private readonly string _dateTimeStamp;
        private readonly string _methodType;
        private readonly string _methodCode;
        private readonly string _checkSum;
        private readonly string _executionAllowedTo;
        /// <summary>
        /// The one mutable field. It defaults to false, neither constructor sets it, and ToXml
        /// leaves it out.
        /// </summary>
        private bool _treatWarningsAsErrors;

        /// <summary>
        /// Takes the checksum and timestamp as given, so unlike the row-based constructor nothing
        /// here derives the checksum from methodCode.
        /// </summary>
        internal CacheMethodInfo(string id, string name, string dateTimeStamp, string methodType, string methodCode, string checkSum, string executionAllowedTo)
        {
            _id = id;
            _name = name;
            _dateTimeStamp = dateTimeStamp;
            _methodType = methodType;
            _methodCode = methodCode;
            _checkSum = checkSum;
            _executionAllowedTo = executionAllowedTo;
        }

        private CacheMethodInfo(CallContext cco, IInnovatorDataSet rs)
        {
            _id = Conversions.ToString(rs["id", null]);
            _name = Conversions.ToString(rs["name", null]);
            _executionAllowedTo = Conversions.ToString(rs["execution_allowed_to", null]);
            _methodType = Conversions.ToString(rs["method_type", null]);
            // Only method_code defaults to an empty string, which gives Md5String16 on the next
            // line a string to hash. The other columns default to null, and ToXml then drops them.
            _methodCode = Conversions.ToString(rs["method_code", ""]);
            _checkSum = _methodCode.Md5String16();
            // The timestamp passes created_on, itself defaulted to DateTime.UtcNow, as the default
            // for modified_on. It is then rendered as a local string in the time zone of the
            // current I18n session context.
            _dateTimeStamp = DateTimeConverter.ToLocalString(I18nSessionContext.Current.GetTimeZone(cco.Cache), Conversions.ToDate(rs["modified_on", rs["created_on", DateTime.UtcNow]]));
        }

        internal bool TreatWarningsAsErrors
        {
            get
            {
                return _treatWarningsAsErrors;
            }
            set
            {
                _treatWarningsAsErrors = value;
            }
        }

        internal string Id
        {
            get
            {
                return _id;
            }
        }

        internal string Name
        {
            get
            {
                return _name;
            }
        }

        internal string MethodType
        {
            get
            {
                return _methodType;
            }
        }

        internal string MethodCode
        {
            get
            {
                return _methodCode;
            }
        }

        internal string CheckSum
        {
            get
            {
                return _checkSum;
            }
        }

        internal string ExecutionAllowedTo
        {
            get
            {
                return _executionAllowedTo;
            }
        }

        internal static CacheMethodInfo Create(string id, CallContext cco, IInnovatorDatabase connection)
        {
            var methodId = id;
            string sqlQuery = "SELECT id, name, method_type, method_code, modified_on, created_on, execution_allowed_to FROM " + connection.GetTableName("Method") + " WHERE id = @id";
            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, methodId);

            InnovatorDataSet method = connection.ExecuteSelectCommand(sqlQuery, parameters);
            CacheMethodInfo csharpMethod = null;
            // A missing row leaves the result null, so callers must check for null rather than
            // catch an exception.
            if (!method.Eof)
            {
                csharpMethod = new CacheMethodInfo(cco, method);
            }

            return csharpMethod;
        }

        /// <summary>
        /// A null value adds no attribute at all, so a missing column gives an absent attribute
        /// instead of an empty one.
        /// </summary>
        private static void AddAttribute(XmlElement elem, string name, string value)
        {
            if (value != null)
            {
                elem.SetAttribute(name, value);
            }
        }

        internal XmlElement ToXml(XmlDocument doc)
        {
            var res = doc.CreateElement("Item");

            const string id = "id";
            AddAttribute(res, id, _id);

            const string name = "name";
            AddAttribute(res, name, _name);

            const string datetimestamp = "datetimestamp";
            AddAttribute(res, datetimestamp, _dateTimeStamp);

            const string method_type = "method_type";
            AddAttribute(res, method_type, _methodType);

            const string checksum = "checksum";
            AddAttribute(res, checksum, _checkSum);

            const string execution_allowed_to = "execution_allowed_to";
            AddAttribute(res, execution_allowed_to, ExecutionAllowedTo);

            // The code is set as element text, so XmlElement escapes characters such as < instead
            // of letting them break the document.
            res.InnerText = _methodCode;

            return res;
        }

        public string[] GetGuidsItemDependsOn()
        {
            return new string[] { _id };
        }
    }
}
