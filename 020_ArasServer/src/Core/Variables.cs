/*
 * Gives per-request access to the signed-in user's session values (user id, authenticated user id,
 * login name, password, client address) and to server-wide facts such as locale, license type and
 * machine name. The constructor copies the session entries into fields, and SetUserId,
 * SetAuthUserId and SetUserInfo update both the fields and the session so the two stay aligned.
 * SetUserInfo validates credentials through GetUserInfo, which queries the USER table, and then
 * initializes Permissions for the found user. SetVariable and GetAccountLockoutParamsFromDb write
 * or read rows of the Variable item type.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Web;
using System.Web.Caching;
using Aras.Common;
using Aras.IOM;
using Aras.Server.Security;
using VB = Aras.VisualBasic;

namespace Aras.Server.Core
{
    public class Variables : CCProxy, IVariables
    {
        /// <summary>
        /// Written as permission_id of every Variable item saved by SetVariable.
        /// </summary>
        internal const string SystemVariablePermissionId = "B36FAB005F204DCC8BE883FACFE7A6D2";
        public const string CreatePrivateKeyVarId = "83447EB305B4F753B0CB01A281B7754A";
        public const string CountLicensesVarId = "240291675754464CB9E0288C17D8A02B";
        private string ArasUSERID;
        private string ArasAUTHUSERID;
        private string ArasUSER;
        private string ArasUSERPwd;
        private readonly string ArasUserIPAddr;
        
        internal Variables(CallContext context) : base(context)
        {
            ArasUSERID = VB.CompilerServices.Conversions.ToString(context.SessionII["arasUSERID"]);
            ArasAUTHUSERID = VB.CompilerServices.Conversions.ToString(context.SessionII["arasAUTHUSERID"]);
            ArasUSER = VB.CompilerServices.Conversions.ToString(context.SessionII["arasUSER"]);
            ArasUSERPwd = VB.CompilerServices.Conversions.ToString(context.SessionII["arasPWD"]);
            // When the request has no server variables, the address stays null.
            if (CCO.ContextII.ServerVariables != null)
                ArasUserIPAddr =
                    VB.CompilerServices.Conversions.ToString(context.ContextII.ServerVariables["REMOTE_ADDR"]);
        }

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "ID")]
        public string GetUserID()
        {
            return ArasUSERID;
        }

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "ID")]
        public string GetAuthUserID()
        {
            return ArasAUTHUSERID;
        }

        public string GetLoginName()
        {
            return ArasUSER;
        }

        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Addr")]
        public string GetUserIPAddr()
        {
            return ArasUserIPAddr;
        }

        public string GetServerLocale(bool isCaching)
        {
            string serverLocale = null;
            if (isCaching)
            {
                // The locale is cached process-wide under serverLocale with a five-minute absolute
                // expiry, so when caching is on a change on the machine shows up within about five
                // minutes.
                object locale = HttpRuntime.Cache.Get("serverLocale");
                if (locale == null)
                {
                    serverLocale = RegionAndLanguageHelper.GetMachineCurrentLocation();
                    HttpRuntime.Cache.Insert("serverLocale", serverLocale, null, DateTime.Now.AddMinutes(5),
                        System.Web.Caching.Cache.NoSlidingExpiration);
                }
                else
                {
                    serverLocale = VB.CompilerServices.Conversions.ToString(locale);
                }
            }
            else
            {
                serverLocale = RegionAndLanguageHelper.GetMachineCurrentLocation();
            }

            // Both the cached and uncached paths end here, so an empty or null locale surfaces as
            // ServerLocaleCannotBeDetectedException rather than as a return value.
            if (string.IsNullOrEmpty(serverLocale))
            {
                throw new ServerLocaleCannotBeDetectedException();
            }

            return serverLocale;
        }

        public Enums.LicenseType GetLicenseType()
        {
            if (InnovatorServerConfig.IsVerifiedLicenseType())
            {
                return Enums.LicenseType.Verified;
            }
            
            // Any configuration that is not verified is reported as Unlimited; there is no third
            // outcome.
            return Enums.LicenseType.Unlimited;
        }

        public string GetServerName()
        {
            return Environment.MachineName;
        }

        public int GetActiveUsersCount(IInnovatorDatabase innovatorDatabase)
        {
            return Permissions.GetActiveUsersCount(innovatorDatabase);
        }

        public string GetFrameworkLicenseKey()
        {
            return InnovatorServerConfig.GetLicenseKey();
        }

        internal string GetUserPassword()
        {
            return ArasUSERPwd;
        }

        internal void SetAuthUserId(string value)
        {
            ArasAUTHUSERID = value;
            CCO.SessionII["arasAUTHUSERID"] = value;
        }

        internal void SetUserId(string value)
        {
            ArasUSERID = value;
            CCO.SessionII["arasUSERID"] = value;
        }

        internal bool SetUserInfo(string loginName, string password)
        {
            bool result = false;
            result = false;
            // A null login or password returns false before any database access or session change.
            if (loginName == null || password == null)
            {
                return result;
            }

            InnovatorDatabase db = InnDatabase;
            IInnovatorDataSet dataSet = GetUserInfo(loginName, password, InnDatabase);

            if (dataSet != null && !dataSet.Eof)
            {
                ArasUSERID = VB.CompilerServices.Conversions.ToString(dataSet["id"]);
                // Permissions must be initialized for the new id before the identity count below
                // is read from Permissions.Current.
                Aras.Server.Security.Permissions.Initialize(CCO, db, ArasUSERID);
                ArasUSER = loginName;
                ArasUSERPwd = password;
                CCO.SessionII["arasUSERID"] = ArasUSERID;
                CCO.SessionII["arasUSER"] = ArasUSER;
                CCO.SessionII["arasPWD"] = ArasUSERPwd;

                // The session already holds the new user when this check runs; a user with zero
                // identities ends in RollbackTransactionsAndThrowException.
                if (Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList.Count == 0)
                    CCO.Utilities.RollbackTransactionsAndThrowException(loginName +
                                                                        " does not belong to any Identity");

                result = true;
            }

            // An empty result set leaves the fields and the session unchanged and returns false.
            return result;
        }

        internal void GetAccountLockoutParamsFromDb(ref int thresholdTriesNumber, ref int durationMinutes)
        {
            var db = CCO.DB.InnDatabase;
            // ORDER BY NAME puts AccountLockoutDuration_minutes before
            // AccountLockoutThreshold_triesNum, because D sorts before T; the loop relies on that
            // to map row 0 to the duration and row 1 to the threshold.
            string sqlGetParams = string.Format(CultureInfo.InvariantCulture,
                "SELECT [VALUE] FROM {0} WHERE [NAME] = 'AccountLockoutDuration_minutes' OR [NAME] = 'AccountLockoutThreshold_triesNum' ORDER BY NAME",
                db.GetTableName("Variable"));
            InnovatorDataSet reader = db.ExecuteSelectCommand(sqlGetParams);
            int iParam = 0;

            // Rows are mapped by position, not by NAME; with no rows both ref arguments keep their
            // incoming values, and rows after the second are ignored.
            while (!reader.Eof)
            {
                if (iParam == 0)
                {
                    try
                    {
                        durationMinutes = VB.CompilerServices.Conversions.ToInteger(reader[0, -1]);
                    }
                    catch
                    {
                        // A value that cannot be converted to an integer, e.g. non-numeric text
                        // such as abc, becomes -1 instead of raising.
                        durationMinutes = -1;
                    }
                }

                if (iParam == 1)
                {
                    try
                    {
                        thresholdTriesNumber = VB.CompilerServices.Conversions.ToInteger(reader[0, -1]);
                    }
                    catch
                    {
                        thresholdTriesNumber = -1;
                    }
                }

                iParam += 1;
                reader.MoveNext();
            }
        }

        internal IInnovatorDataSet GetUserInfo(string loginName, string password, InnovatorDatabase db)
        {
            // Routed through the interface so that the explicit IVariables implementation below is
            // the one executed.
            return (this as IVariables).GetUserInfo(loginName, password, db);
        }

        private IInnovatorDataSet IVariables_GetUserInfo(string loginName, string password, InnovatorDatabase db)
        {
            if (loginName == null || password == null)
            {
                return null;
            }

            // Only enabled accounts match; all three values are bound as parameters, and the
            // password is bound with the md5_ data type under
            // DbAccessSecurityLevel.Md5ReadEnabled.
            string query = "SELECT [ID] FROM " + InnDatabase.GetTableName("USER") +
                           " WHERE [LOGON_ENABLED] = @logon_enabled AND [LOGIN_NAME] = @login_name AND [PASSWORD] = @password";
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@logon_enabled", InnovatorDataType.boolean_, "1");
            parameters.Add("@login_name", InnovatorDataType.string_, loginName);
            parameters.Add("@password", InnovatorDataType.md5_, password);
            return db.ExecuteSelectCommand(query, parameters, DbAccessSecurityLevel.Md5ReadEnabled);
        }

        IInnovatorDataSet IVariables.GetUserInfo(string loginName, string password, InnovatorDatabase db)
        {
            return IVariables_GetUserInfo(loginName, password, db);
        }
        
        internal static void SetVariable(string id, string name, string value, bool add, CallContext cco)
        {
            var outDom = XML.CreateNewXMLDocument();
            var inDom = XML.CreateNewXMLDocument(
                "<Item type='Variable' id='' action=''><name/><value/><permission_id/></Item>");
            // ChildNodes indices follow the template: 0 is name, 1 is value, 2 is permission_id.
            var itemNode = inDom.ChildNodes[0];
            itemNode.ChildNodes[0].InnerText = name;
            itemNode.ChildNodes[1].InnerText = value;
            itemNode.ChildNodes[2].InnerText = SystemVariablePermissionId;
            itemNode.Attributes["id"].Value = id;
            // The add flag picks the action attribute: true gives add, false gives edit.
            itemNode.Attributes["action"].Value = VB.CompilerServices.Conversions.ToString(@add ? "add" : "edit");

            // The result document is discarded, and SetVariable returns nothing from ApplyItem.
            cco.ApplyItem.ApplyItem(ref inDom, null, ref outDom);
        }
    }
}
