/*
 * Writes one row into the SystemEventLog table for a raised system event. Its comment text comes
 * from the log message template of the event's descriptor. Construction fails unless a fixed user
 * id resolves to the super-user identity. That same id is later stamped as creator and modifier of
 * each row. CreateSystemLogRecord first expands the template with TransformLogMessage and then
 * inserts the row inside its own transaction. It commits and closes on success, or rolls back,
 * closes and rethrows on any failure.
 */
using Aras.VisualBasic;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Data.Common;
using System.Text.RegularExpressions;

namespace Aras.Server.Core
{
	class SystemEventLog
	{
		IUtilities utilities;
		IInnovatorSession session;
		IErrorLookup errorLookup;
		IVariables variables;
		IDatabase db;
		ICache cache;

		internal SystemEventLog(IUtilities utilities, IInnovatorSession session, IErrorLookup errorLookup, IVariables variables, IDatabase db, ICache cache)
		{
			this.utilities = utilities;
			this.session = session;
			this.errorLookup = errorLookup;
			this.variables = variables;
			this.db = db;
			this.cache = cache;

			// Compares the super-user identity id with the identity found for this user id,
			// case-sensitively; any mismatch, including a lookup that returns a different id,
			// aborts construction.
			if (Operators.CompareString(SysIdentities.Super_User, utilities.GetIdentityIdByUserId("AD30A6D8D3B642F5A2AFED1A4B02BEFA"), false) != 0)
			{
				throw ServerExceptionFactory.Create(errorLookup, typeof(InvalidSuperUserIdException));
			}
		}

		/// <summary>
		/// Replaces each placeholder in the template with its value. Example: template
		/// "%method_name%: %comment%" with method "Foo" and comment "done" yields "Foo: done".
		/// </summary>
		string TransformLogMessage(string template, string eventType, string methodName, string loginName, string comment)
		{
			// A missing template falls back to the bare comment, so the result is then just the
			// comment text.
			if (String.IsNullOrEmpty(template))
				template = "%comment%";

			string ipAddr = variables.GetUserIPAddr();
			// Regex.Replace rejects a null replacement, so a missing IP address becomes an empty
			// string.
			if (ipAddr == null)
				ipAddr = String.Empty;

			string sessId = session.SessionID;

			template = Regex.Replace(template, "%method_name%", methodName);
			template = Regex.Replace(template, "%login_name%", loginName);
			template = Regex.Replace(template, "%event_type%", eventType);
			template = Regex.Replace(template, "%ip_address%", ipAddr);
			template = Regex.Replace(template, "%session_id%", sessId);
			// The comment is substituted last, so placeholder-like text inside the comment itself
			// is left unexpanded.
			template = Regex.Replace(template, "%comment%", comment);

			return template;
		}

        /// <summary>
        /// The descriptor must be non-null because its LogMessage is read immediately.
        /// </summary>
        internal void CreateSystemLogRecord(SystemEventLogDescriptor descriptor, EventSpecificData eventType, string methodName, string loginName, string comment)
        {
            // The expanded message replaces the caller's comment and is what gets stored in
            // comment_text.
            comment = TransformLogMessage(descriptor.LogMessage, eventType.ToString(), methodName, loginName, comment);

            InnovatorDatabase dbConnection = db.GetDatabase();
            try
            {
                // The lookup sits inside the try, so a failure here still reaches the
                // rollback-and-close path.
                ItemTypeInfo itemType = cache.GetItemTypeFromCache(CriteriaType.Name, "SystemEventLog");
                dbConnection.BeginTransaction();

                // The same new id serves as both id and config_id, making the row its own
                // configuration.
                string newId = utilities.NewId();

                InnovatorDBCommandParameterCollection valsCol =
                    new InnovatorDBCommandParameterCollection();
                valsCol.Add("@id",
                    InnovatorDataType.item_,
                    newId);
                valsCol.Add("@config_id",
                    InnovatorDataType.item_,
                    newId);
                // created_on and modified_on each read UtcNow separately, so they can differ by a
                // tiny amount.
                valsCol.Add("@created_on",
                    InnovatorDataType.date_,
                    System.DateTime.UtcNow);
                valsCol.Add("@created_by_id",
                    InnovatorDataType.item_,
                    "AD30A6D8D3B642F5A2AFED1A4B02BEFA");
                valsCol.Add("@modified_on",
                    InnovatorDataType.date_,
                    System.DateTime.UtcNow);
                valsCol.Add("@modified_by_id",
                    InnovatorDataType.item_,
                    "AD30A6D8D3B642F5A2AFED1A4B02BEFA");
                // The row takes the SystemEventLog item type's default permission.
                valsCol.Add("@permission_id",
                    InnovatorDataType.item_,
                    itemType.Default_permission_id);
                valsCol.Add("@event_type",
                    InnovatorDataType.string_,
                    eventType.ToString());
                valsCol.Add("@method_name",
                    InnovatorDataType.string_,
                    methodName);
                valsCol.Add("@login_name",
                    InnovatorDataType.string_,
                    loginName);
                // The IP address is read again here without the empty-string fallback used for the
                // message.
                valsCol.Add("@ip_address",
                    InnovatorDataType.string_,
                    variables.GetUserIPAddr());
                // The stored session column uses ArasSessionId, while the %session_id% placeholder
                // uses SessionID.
                valsCol.Add("@session_id",
                    InnovatorDataType.string_,
                    session.ArasSessionId);
                valsCol.Add("@comment_text",
                    InnovatorDataType.string_,
                    comment);

                dbConnection.InsertOneRowParametrized("SystemEventLog", valsCol);
                dbConnection.CommitTransaction();
                // The connection is closed only after a successful commit; the catch block handles
                // closing on failure.
                dbConnection.CloseConnection();
            }
        
            catch (Exception)
            {
                dbConnection.RollbackAndClose();
                // The bare throw rethrows the original exception after the transaction is undone.
                throw;
            }

        }
    }
}
