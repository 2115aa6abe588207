/*
 * Loads the log level and message template configured for one system event type from the database.
 * It returns null when the needed item types are not in the cache or when no descriptor row
 * matches. Otherwise it returns an immutable holder of the two values.
 */
using System;
using Aras.VisualBasic;
using Aras.VisualBasic.CompilerServices;
using System.Globalization;

namespace Aras.Server.Core
{
    class SystemEventLogDescriptor
    {
        private int _logLevel;
        private string _logMessage;

        private SystemEventLogDescriptor(int log_level, string log_message)
        {
            _logLevel = log_level;
            _logMessage = log_message;
        }

        internal static SystemEventLogDescriptor Create(ICache cache,IDatabase database,SystemEvent systemEvent)
        {
            ItemTypeInfo descriptorIt = cache.TryGetItemTypeFromCache(CriteriaType.Name, "SystemEventLogDescriptor");
            ItemTypeInfo systemEventIt = cache.TryGetItemTypeFromCache(CriteriaType.Name, "SystemEvent");
            // Without both item type definitions there is nothing to query, so the caller receives
            // null.
            if (descriptorIt == null || systemEventIt == null)
            {
                return null;
            }

            InnovatorDatabase dbms = database.InnDatabase;
            InnovatorDataSet set = null;

            // Selects the descriptor linked to the SystemEvent whose event_type equals the
            // parameter; physical table names come from GetTableName.
            string sql = String.Format(CultureInfo.InvariantCulture,
                "SELECT log_level,log_message FROM {0} WHERE system_event = (SELECT id FROM {1} WHERE event_type = @event_type)",
                dbms.GetTableName("SystemEventLogDescriptor"), dbms.GetTableName("SystemEvent"));

            InnovatorDBCommandParameterCollection sqlParam = new InnovatorDBCommandParameterCollection();
            // The event type is sent as its ToString text, typed as a list value.
            sqlParam.Add("@event_type", InnovatorDataType.list_, systemEvent.EventType.ToString());

            set = dbms.ExecuteSelectCommand(sql, sqlParam);

            // No matching descriptor also yields null rather than an exception.
            if (set.RowsNumber == 0)
            {
                return null;
            }

            int logLevel = 0;
            if (!int.TryParse(Conversions.ToString(set["log_level", ""]), NumberStyles.Integer, CultureInfo.InvariantCulture, out logLevel))
            {
                //if problem with conversion int.MaxValue is used
                logLevel = Int32.MaxValue;
            }

            // The message is kept as read, and may be an empty string.
            return new SystemEventLogDescriptor(logLevel, Conversions.ToString(set["log_message", ""]));
        }

        internal int LogLevel
        {
            get
            {
                return _logLevel;
            }
        }

        internal string LogMessage
        {
            get
            {
                return _logMessage;
            }
        }
    }
}
