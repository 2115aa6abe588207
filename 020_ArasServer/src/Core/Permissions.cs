/*
 * Implements the server's login and logoff flow, per-item permission checks and the upkeep of item
 * permission records, all through the call context CCO. Authenticate validates credentials and
 * counts failed attempts per database, user and address in the shared StaticArasInternalCache. On
 * a counted login it lowers the application-wide "lic_count" and registers an "aras_user_<session
 * id>" entry; Logoff and RemoveSessionFromApp remove that entry and, for limited license types,
 * return the license. CheckPermissions and the static GetPermissionsEx evaluate access through the
 * database GetPermissions function. The discover clause builders emit SQL that callers embed in
 * item queries together with the creator, manager and owner parameters bound by
 * AddCreatorManagerOwnerIdsIfNeed. Permission changes cascade to relationships that use source
 * access through UpdateRelationshipsPerms.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Security;
using System.Xml;
using System.Xml.XPath;
using Aras.Common.Cryptography;
using Aras.Diagnostics;
using Aras.Server.Licensing;
using Aras.Server.Security;
using Aras.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;

namespace Aras.Server.Core
{
    public class Permissions : CCProxy, IPermissions
    {
        #region Internal's
        /// <summary>
        /// SQL parameter names for the creator, manager and owner system identities, used by the
        /// discover and permission queries. AddCreatorManagerOwnerIdsIfNeed binds them, so any
        /// query built with these names needs that call before it runs.
        /// </summary>
        internal const string CreatorDbParamNm = "@$Crtr";
        internal const string ManagerDbParamNm = "@$Mngr";
        internal const string OwnerDbParamNm = "@$Ownr";

        /// <summary>
        /// Process-wide store shared by every instance and request. Authenticate uses it to hold
        /// failed-login counters keyed "database;user;address", each stored with an expiry of the
        /// lockout time.
        /// </summary>
        internal static ArasInternalCache StaticArasInternalCache = new ArasInternalCache();
        #endregion

        #region internal

        internal Permissions(CallContext callContext)
            : base(callContext)
        {
        }
        #endregion
        #region IPermissions Members

        /// <summary>
        /// Forwards to the internal overload, supplying the context's cache, error lookup and
        /// database.
        /// </summary>
        void IPermissions.UpdateRelationshipsPerms(string itemTypeId, string[] idList, string newPermissionId, bool includeForAll, Dictionary<string, string> propsForUpdate)
        {
            UpdateRelationshipsPerms(CCO.Cache, CCO.ErrorLookup, CCO.DB.InnDatabase, itemTypeId, idList, newPermissionId, includeForAll, propsForUpdate);
        }

        #region "Checking Permissions"
        void IPermissions.CheckPermissions(ItemTypeInfo itemType, string[] idList, PermissionType permissionType)
        {
            CheckPermissions(itemType, idList, permissionType);
        }

        #endregion

        bool IPermissions.HasPermissionsForClient(XmlDocument inDom)
        {
            return HasPermissionsForClientInternal(inDom);
        }
        #endregion
        #region enum's

        /// <summary>
        /// Enum.TryParse matches member names such as "can_get" case-sensitively and also accepts
        /// numeric strings. Any other text raises NotSupportedException carrying the input, which
        /// HasPermissionsForClientInternal lets propagate.
        /// </summary>
        internal static PermissionType StringToPermissionType(string permissionTypeString)
        {
            var result = PermissionType.can_get;
            if (Enum.TryParse(permissionTypeString, out result))
            {
                return result;
            }
            throw new NotSupportedException(permissionTypeString);
        }

        #endregion

        #region Login

        /// <summary>
        /// Checks the credentials of a new login, or of a request on an existing session, and
        /// maintains the session and license bookkeeping. Without an Aras session id it runs the
        /// lockout, session-timeout and license checks; with one it only confirms that the stored
        /// credentials match and the application entry still exists. It may then reject an expired
        /// password, creates the session entries on a first login, refreshes the last-activity slot
        /// otherwise, and stamps last_login_date for validate-user actions. Any
        /// InnovatorServerException passes through the FailedLogin system event before it leaves.
        /// </summary>
        [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
        [SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
        internal void Authenticate(AuthInfo.BaseAuthenticateInfo authenticateInfo,
            bool ignorePasswordExpiring, bool isValidateUserAction, bool isChangeUserPwdAction)
        {
            try
            {
                string cKey = "";
                bool bCountLicense = false;
                InnovatorDatabase iDB = CCO.DB.InnDatabase;
                string qry = null;
                InnovatorDataSet rs = null;
                // Requests to the notification server page are exempt from license counting, from
                // the session-timeout rule and from the disconnected check below.
                var isNotificationServer = (Operators.CompareString(CCO.ContextII.AppRelativeCurrentExecutionFilePath, "~/UserNotifications/Auth/NotificationServer.aspx", false) == 0);

                // The application-level flag makes the database function rebuild run once per
                // database name for the life of the application, instead of on every login.
                var tmpKey = string.Concat("RebuildInnovatorDbFunctionsIfNeedHappendOnce", CCO.DB.DatabaseName);
                if (CCO.ApplicationII[tmpKey] == null)
                {
                    ((InnovatorSQLServerDatabase)CCO.DB.InnDatabase).RebuildInnovatorDbFunctionsIfNeed();
                    CCO.ApplicationII[tmpKey] = true;
                }

                // No Aras session yet means this is a fresh login, so the full credential, lockout
                // and license checks apply.
                if (CCO.SessionII.ArasSessionId == null)
                {
                    string curIp = CCO.ContextII.UserHostAddress;
                    string curDb = CCO.DB.DatabaseName;
                    // The counter key combines database, user name and client address, so the same
                    // user connecting from another address keeps a separate count.
                    cKey = string.Format(CultureInfo.InvariantCulture, "{0};{1};{2}", curDb, authenticateInfo.UserName, curIp);
                    int cnt = -1;
                    if (StaticArasInternalCache.Item(cKey) != null)
                    {
                        cnt = Conversions.ToInteger(StaticArasInternalCache.Item(cKey));
                    }

                    // SetUserInfo reports whether the name and password were accepted. The lockout
                    // block runs on a failure, and also while earlier failures are still counted,
                    // so a correct password cannot get through while an account is blocked.
                    bool b = CCO.Variables.SetUserInfo(authenticateInfo.UserName, authenticateInfo.UserPassword);
                    if (!b || cnt > 0)
                    {
                        int maxAttempt = -1, timeToUnlock = -1;
                        CCO.Variables.GetAccountLockoutParamsFromDb(ref maxAttempt, ref timeToUnlock);
                        // Lockout is active only when both database parameters are positive;
                        // otherwise a failure goes straight to the authentication error. Example
                        // with maxAttempt 3 and timeToUnlock 5: three wrong passwords give counts
                        // 1, 2 and 3, and the third one blocks. A correct password after that
                        // makes the count 4, which exceeds 3 and blocks again. A correct password
                        // after only two failures makes the count 3, which is allowed, and the
                        // counter is then removed.
                        if (maxAttempt > 0 && timeToUnlock > 0)
                        {
                            cnt = 0;
                            if (StaticArasInternalCache.Item(cKey) != null)
                            {
                                cnt = Conversions.ToInteger(StaticArasInternalCache.Item(cKey));
                            }

                            // Every attempt that reaches this point, successful or not, raises the
                            // count. The count is stored with an expiry of timeToUnlock minutes
                            // from now.
                            cnt = checked(cnt + 1);
                            var ts = new TimeSpan(0, timeToUnlock, 0);
                            var expTime = DateAndTime.Now.Add(ts);
                            StaticArasInternalCache.Add(cKey, cnt, expTime);
                            if (cnt > maxAttempt || (!b && cnt == maxAttempt))
                            {
                                // Only the wording differs between one minute and several minutes.
                                if (timeToUnlock == 1)
                                {
                                    CCO.Utilities.RollbackTransactionsAndThrowException(string.Format(CultureInfo.InvariantCulture, "Your account has been blocked for {0} minute from the ip address {1}.", timeToUnlock, curIp));
                                }
                                else
                                {
                                    CCO.Utilities.RollbackTransactionsAndThrowException(string.Format(CultureInfo.InvariantCulture, "Your account has been blocked for {0} minutes from the ip address {1}.", timeToUnlock, curIp));
                                }
                            }
                        }

                        // A wrong password that did not trigger a block still fails here with the
                        // plain authentication error.
                        if (!b)
                        {
                            CCO.Utilities.RollbackTransactionsAndThrowException("Authentication failed for " + authenticateInfo.UserName);
                        }
                    }

                    // Reaching this line means the credentials were accepted and no block applied,
                    // so the failed-attempt counter for this key is cleared.
                    StaticArasInternalCache.Remove(cKey);
                    // With session timeout enabled, a request that arrives without an Aras session
                    // is reported as an expired session. Only validate-user, change-password and
                    // notification-server requests may proceed without a session here.
                    string enableSessionTimeout = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "enable_session_time_out", "false"));
                    if (Operators.CompareString(enableSessionTimeout, "true", false) == 0 && !isValidateUserAction && !isChangeUserPwdAction && !isNotificationServer)
                    {
                        CCO.Utilities.RollbackTransactionsAndThrowException(FaultCodes.Authenticate_SessionTimeout, "Your session has expired. Please, login to continue.");
                    }

                    CCO.Variables.SetAuthUserId(CCO.Variables.GetUserID());
                    // The vadmin account and notification-server requests do not consume a
                    // license. Every other login must find lic_count above zero and at least one
                    // identity for the user.
                    bCountLicense = (Operators.CompareString(authenticateInfo.UserName, GetVAdminName(), false) != 0) && (!isNotificationServer);

                    if (bCountLicense)
                    {
                        if ((Conversions.ToInteger(CCO.ApplicationII["lic_count"]) == 0))
                        {
                            CCO.Utilities.RollbackTransactionsAndThrowException("No more licenses available");
                        }

                        if (Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList.Count == 0)
                        {
                            CCO.Utilities.RollbackTransactionsAndThrowException(authenticateInfo.UserName + " does not belong to any Identity");
                        }
                    }
                }
                else
                {
                    // On an existing session, the stored login name and password must equal the
                    // pair sent with this request, compared case-sensitively. A different pair
                    // raises AlreadyLoggedInException instead of switching users.
                    var loginName = CCO.Variables.GetLoginName();
                    var userPassword = CCO.Variables.GetUserPassword();
                    if (Operators.CompareString(loginName, authenticateInfo.UserName, false) != 0 || Operators.CompareString(userPassword, authenticateInfo.UserPassword, false) != 0)
                    {
                        throw new AlreadyLoggedInException();
                    }

                    // RemoveSessionFromApp deletes this application entry. A missing entry for a
                    // license-counted user therefore means the session was dropped, and the
                    // request is refused.
                    cKey = "aras_user_" + CCO.SessionII.ArasSessionId;
                    if (CCO.ApplicationII[cKey] == null && (Operators.CompareString(authenticateInfo.UserName, GetVAdminName(), false) != 0) && (!isNotificationServer))
                    {
                        CCO.Utilities.RollbackTransactionsAndThrowException("You are disconnected");
                    }
                }

                // Password age is checked only when both the User and Identity item types carry
                // the needed properties; databases without those columns skip the check.
                if (!ignorePasswordExpiring)
                {
                    if (DoesItemTypeHaveProperty("User", "pwd_is_set_on") && DoesItemTypeHaveProperty("Identity", "maximum_pwd_age"))
                    {
                        string identityIdsForSql = "";
                        string identitylist = Aras.Server.Security.Permissions.Current.IdentitiesList;
                        // IsIdListStandard prepares identityIdsForSql, the text placed inside the
                        // IN list below, from the identity list and the @idens_list parameter
                        // name.
                        iDB.IsIdListStandard(ref identitylist, "@idens_list", ref identityIdsForSql);
                        // The query takes the smallest positive maximum_pwd_age among the user's
                        // identities. It also counts the days from the date given by sqlNull over
                        // pwd_is_set_on and created_on to now. Example: limits of 90 and 180 on
                        // two identities give 90; a password set 95 days ago gives diff 95, and 95
                        // >= 90 raises PasswordExpiredException.
                        qry = string.Format(CultureInfo.InvariantCulture,
                            @"SELECT [pwd_is_set_on],
                                     (SELECT MIN([maximum_pwd_age]) FROM " + iDB.GetTableName("IDENTITY") + @"
                                      WHERE [maximum_pwd_age]>@maximum_pwd_age AND [id] IN ({0})) as [max_pwd_age_value], 
                                     DATEDIFF(d, " + iDB.sqlNull() + @"([pwd_is_set_on], [created_on]), {1}) [diff]
                              FROM " + iDB.GetTableName("USER") + @"
                              WHERE [id]=@id", identityIdsForSql, InnDatabase.sqlNow());

                        var parameters = new InnovatorDBCommandParameterCollection();
                        parameters.Add("@id", InnovatorDataType.item_, GetUserID());
                        parameters.Add("@maximum_pwd_age", InnovatorDataType.integer_, 0);
                        parameters.Add("@idens_list", InnovatorDataType.text_, Aras.Server.Security.Permissions.Current.IdentitiesList);
                        rs = iDB.ExecuteSelectCommand(qry, parameters);
                        int maxPwdAge = Conversions.ToInteger(rs["max_pwd_age_value", 0]);
                        int pwdAge = Conversions.ToInteger(rs["diff", 0]);
                        // A maxPwdAge of zero means no identity sets a positive limit, which turns
                        // the expiry check off.
                        if (maxPwdAge > 0 && pwdAge >= maxPwdAge)
                        {
                            // The exception carries whichever of the two password policy variables
                            // exist. When a current User_pwd_checkPolicy method is stored, it also
                            // carries that method's id, name and code.
                            VarInfo minSymbolsSystemVarWrapper = CCO.Cache.GetVarInfoFromCache("User_pwd_symbols_min_number", null);
                            VarInfo minDigitsSystemVarWrapper = CCO.Cache.GetVarInfoFromCache("User_pwd_digits_min_number", null);
                            var minSystemVars = new List<VarInfo>();
                            if (minSymbolsSystemVarWrapper != null)
                            {
                                minSystemVars.Add(minSymbolsSystemVarWrapper);
                            }
                            if (minDigitsSystemVarWrapper != null)
                            {
                                minSystemVars.Add(minDigitsSystemVarWrapper);
                            }

                            MyMethodInfo serverMethod = null;
                            qry = string.Format(CultureInfo.InvariantCulture, "SELECT [ID], [NAME], [METHOD_CODE] FROM {0} WHERE [NAME]=@name AND [IS_CURRENT]=@is_current", iDB.GetTableName("Method"));
                            parameters.Clear();
                            parameters.Add("@is_current", InnovatorDataType.boolean_, "1");
                            parameters.Add("@name", InnovatorDataType.string_, "User_pwd_checkPolicy");
                            rs = iDB.ExecuteSelectCommand(qry, parameters);
                            if (!rs.Eof)
                            {
                                serverMethod = new MyMethodInfo(Conversions.ToString(rs[0, ""]), Conversions.ToString(rs[1, ""]),
                                    Conversions.ToString(rs[2, ""]));
                            }

                            throw new PasswordExpiredException(minSystemVars.ToArray(), serverMethod);
                        }
                    }
                }

                // On the first successful login, the new session id and the user's id, login name,
                // password, address and identity list go into the session. The existing-session
                // branch compares later requests against these values.
                if (CCO.SessionII.ArasSessionId == null)
                {
                    CCO.SessionII.ArasSessionId = CCO.Utilities.NewId();
                    CCO.SessionII["arasUSERID"] = GetUserID();
                    CCO.SessionII["arasUSER"] = CCO.Variables.GetLoginName();
                    CCO.SessionII["arasPWD"] = CCO.Variables.GetUserPassword();
                    CCO.SessionII["arasIP"] = CCO.Variables.GetUserIPAddr();
                    CCO.SessionII["identityList"] = Aras.Server.Security.Permissions.Current.IdentitiesList;
                    if (bCountLicense)
                    {
                        cKey = "aras_user_" + CCO.SessionII.ArasSessionId;
                        DateTime dt = DateAndTime.Now;
                        // lic_count is decremented only for limited license types, and only under
                        // the application lock, so that concurrent logins do not lose an update.
                        if (IsLockRequired())
                        {
                            CCO.ApplicationII.Lock();
                            CCO.ApplicationII["lic_count"] = checked(Conversions.ToInteger(CCO.ApplicationII["lic_count"]) - 1);
                            CCO.ApplicationII.Unlock();
                        }

                        // The session's application entry holds the login name, two copies of the
                        // login time, a fixed "comments" text and the database name. Slot 2 is
                        // refreshed on later requests.
                        CCO.ApplicationII[cKey] = new object[5]
                        {
                            CCO.Variables.GetLoginName(),
                            dt,
                            dt,
                            "comments", 
                            CCO.DB.DatabaseName
                        };

                        // SuccessfulLogin fires only for logins that consumed a license.
                        SuccessfulLoginEventArgs loginEventArgs = new SuccessfulLoginEventArgs(authenticateInfo.UserName);
                        CCO.SystemEvent[EventSpecificData.SuccessfulLogin].Fire(null, loginEventArgs);
                    }
                }
                else
                {
                    // For an existing session, cKey still holds the "aras_user_" key built above.
                    // Refreshing slot 2 records the time of the latest authenticated request.
                    if (CCO.ApplicationII[cKey] != null)
                    {
                        object[] arr = (object[])CCO.ApplicationII[cKey];
                        arr[2] = DateAndTime.Now;
                        CCO.ApplicationII[cKey] = arr;
                    }
                }

                // Validate-user actions also stamp last_login_date with the database time,
                // provided the User item type has that property.
                if (isValidateUserAction)
                {
                    if (DoesItemTypeHaveProperty("User", "last_login_date"))
                    {
                        var parameters = new InnovatorDBCommandParameterCollection();
                        qry = "UPDATE " + InnDatabase.GetTableName("User") + " SET [last_login_date]=" + InnDatabase.sqlNow() + " WHERE [ID]=@id";
                        parameters.Clear();
                        parameters.Add("@id", InnovatorDataType.item_, GetUserID());
                        CCO.DB.InnDatabase.ExecuteSQL(qry, parameters);
                    }
                }
            }
            catch (InnovatorServerException faultEx)
            {
                // The fault is turned into a SOAP fault document so FailedLogin handlers can
                // inspect or replace it. If a handler returns a fault, that fault is thrown
                // instead; otherwise the original exception is rethrown with its stack intact.
                XmlDocument faultDom = XML.CreateNewXMLDocument();
                faultEx.ToSoapFault(faultDom);
                var eventArg = new FailedLoginEventArgs(CCO.Utilities.HTTP_GETVAR("AUTHUSER"));
                XmlDocument faultDomFromEvents = null;
                faultDomFromEvents = CCO.SystemEvent[EventSpecificData.FailedLogin].Fire(faultDom, eventArg);
                if (XML.HasAnyFault(faultDomFromEvents))
                {
                    throw new InnovatorServerException(faultDomFromEvents);
                }

                throw;
            }
        }

        /// <summary>
        /// Looks the item type up by name in the cache and scans its properties for an exact,
        /// case-sensitive name match. An item type that is not found yields false.
        /// </summary>
        private bool DoesItemTypeHaveProperty(string itemTypeNm, string propNm)
        {
            var itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, itemTypeNm);
            if (itemTypeInfo != null)
            {
                PropertiesList props = itemTypeInfo.GetProperties(CCO.Cache);
                for (int ind = 0; ind <= props.Count - 1; ind++)
                {
                    if (string.Equals(props[ind].Name, propNm, StringComparison.Ordinal))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns the virtual admin login name from application state. The first time the value is
        /// missing, the default "vadmin" is stored under the application lock.
        /// </summary>
        public string GetVAdminName()
        {
            string vadminName = null;
            vadminName = Conversions.ToString(CCO.ApplicationII["VAdminName"]);
            if (vadminName == null)
            {
                CCO.ApplicationII.Lock();
                vadminName = "vadmin";
                CCO.ApplicationII["VAdminName"] = vadminName;
                CCO.ApplicationII.Unlock();
            }

            return vadminName;
        }

        #endregion

        #region Logoff

        /// <summary>
        /// The skip_unlock='1' and skip_systemevents='1' attributes, found on any logoff element in
        /// the request, turn off unlocking and the Logout event respectively. The response becomes
        /// "ok" once logoff completes.
        /// </summary>
        internal void Logoff(XmlDocument inDom, XmlDocument outDom)
        {
            var performUnlock = inDom.SelectSingleNode("//logoff[@skip_unlock='1']") == null;
            var performSystemEvents = inDom.SelectSingleNode("//logoff[@skip_systemevents='1']") == null;
            Logoff(performUnlock, performSystemEvents);
            CCO.XML.MakeResponseMessage(outDom, "ok");
        }
        /// <summary>
        /// Locked items are released before the Logout event fires. The finally block removes the
        /// session's application entry, returning its license through RemoveSessionFromApp, and
        /// ends the logger session even when a Logout handler throws.
        /// </summary>
        internal void Logoff(bool performUnlock, bool performSystemEvents)
        {
            if (performUnlock)
            {
                CCO.LockUnlock.UnlockAllLockedItems(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables, CCO.ErrorLookup, CCO.ServerEvents, CCO.DeleteItem);
            }

            try
            {
                if (performSystemEvents)
                {
                    LogoutEventArgs logoutEventArgs = new LogoutEventArgs(CCO.Variables.GetLoginName());
                    CCO.SystemEvent[EventSpecificData.Logout].Fire(null, logoutEventArgs);
                }
            }
            finally
            {
                {
                    CCO.Permissions.RemoveSessionFromApp("aras_user_" + CCO.SessionII.ArasSessionId);
                    CCO.Logger.session_abandon();
                }
            }
        }
        #endregion

        #region HasPermissionsForClient

        /// <summary>
        /// Answers whether the current user holds every permission listed in access_type, separated
        /// by '|', for the requested item. Example: "can_get|can_update" checks both in turn and
        /// returns false at the first one denied. For can_add the request id is read as an ItemType
        /// id. Relationship types that use source access are not checked for can_add and count as
        /// denied. Insufficient permissions become false, while an unknown permission name still
        /// throws from StringToPermissionType.
        /// </summary>
        internal bool HasPermissionsForClientInternal(XmlDocument inDom)
        {
            var actionItem = CCO.XML.GetNotNullRequestItem(inDom);
            string itemId = CCO.XML.GetNotEmptyId(actionItem);

            string requestedActionPermissionType = actionItem.GetAttribute("access_type");
            string[] requestedPermissions = requestedActionPermissionType.Split('|');

            int iter = 0;
            for (iter = 0; iter <= requestedPermissions.Length - 1; iter++)
            {
                ItemTypeInfo itemTypeInfo = null;
                PermissionType permissionType = StringToPermissionType(requestedPermissions[iter]);
                if (permissionType == PermissionType.can_add)
                {
                    itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeId, itemId);
                }
                else
                {
                    itemTypeInfo = CCO.Cache.GetItemTypeFromCache(actionItem);
                }

                var permissionOk = false;
                try
                {
                    if (permissionType == PermissionType.can_add)
                    {
                        if (!itemTypeInfo.IsRelationshipAndUseSrcAccess)
                        {
                            // An add check concerns the type rather than an existing instance, so
                            // the id list holds only an empty string.
                            CheckPermissions(itemTypeInfo, new string[] { "" }, permissionType);
                            permissionOk = true;
                        }
                    }
                    else
                    {
                        CheckPermissions(itemTypeInfo, new string[] { itemId }, permissionType);
                        permissionOk = true;
                    }
                }
                catch (InsufficientPermissionsException)
                {
                }

                if (!permissionOk)
                {
                    return false;
                }
            }

            return true;
        }

#endregion

        /// <summary>
        /// Builds a scalar SQL subquery that computes the discover level of each row of tableName
        /// through the database function GetDiscoverPermissions. It passes the row's permission,
        /// creator, manager, owner and team columns plus the session's identity list, address and
        /// user id parameters. The super user, and item types that do not enforce discovery when
        /// the clause is not for a WHERE, get the literal "9" in place of the subquery.
        /// Relationships using source access are tested with the can_get parameter instead of
        /// can_discover.
        /// </summary>
        internal static string GetDiscoverPermissionsClause(ItemTypeInfo itemTypeInfo, string tableName, string canGetPermType, string canDiscoverPermType, bool isForWhereClause, QueryDataInfo queryDataInfo)
        {
            if (UserHasRootIdentityInternal())
            {
                return "9";
            }

            string permTypeToUse = canDiscoverPermType;
            if (itemTypeInfo != null)
            {
                if (!itemTypeInfo.Enforce_Discovery && !isForWhereClause)
                {
                    return "9";
                }

                if (itemTypeInfo.IsRelationshipAndUseSrcAccess)
                {
                    permTypeToUse = canGetPermType;
                }
            }

            string clause = string.Format(CultureInfo.InvariantCulture,
                @"(SELECT p
                    FROM   [GetDiscoverPermissions] ({0}, {1}.permission_id, {1}.created_by_id, {1}.managed_by_id, {1}.owned_by_id, {1}.team_id, {2}, {3}, {4}, {5}, {6}, {7}))",
                    permTypeToUse,
                    tableName,
                    queryDataInfo.DbParamNmCurIdentityList,
                    queryDataInfo.DbParamNmIpAddr,
                    queryDataInfo.DbParamNmCurUserId,
                    CreatorDbParamNm,
                    ManagerDbParamNm,
                    OwnerDbParamNm);
            return clause;
        }

        /// <summary>
        /// Emits the same subquery as GetDiscoverPermissionsClause, but always, with no super-user
        /// or discovery shortcut. tableAlias defaults to the item type's table name, and the
        /// manager and owner columns are passed as prebuilt alias-qualified strings.
        /// </summary>
        internal static string GetDiscoverPermissionsClause2(ICache cache, IInnovatorDatabase innovatorDatabase, ItemTypeInfo itemTypeInfo, string tableAlias, QueryDataInfo queryDataInfo)
        {
            if (string.IsNullOrEmpty(tableAlias))
            {
                tableAlias = innovatorDatabase.GetTableName(itemTypeInfo);
            }

            string ownerCodeParamValue = tableAlias + ".owned_by_id";
            string tOwnerCodeParamValue = tableAlias + ".managed_by_id";

            string canDiscoverPermType = queryDataInfo.DbParamNmCanDiscover;
            if (itemTypeInfo.IsRelationshipAndUseSrcAccess)
            {
                canDiscoverPermType = queryDataInfo.DbParamNmCanGet;
            }

            string clause = string.Format(CultureInfo.InvariantCulture,
                @"(SELECT p 
 FROM   [GetDiscoverPermissions] ({0}, {1}.permission_id, {1}.created_by_id, {2}, {3}, {1}.team_id, {4}, {5}, {6}, {7}, {8}, {9}))",
 canDiscoverPermType,
 tableAlias,
 tOwnerCodeParamValue,
 ownerCodeParamValue,
 queryDataInfo.DbParamNmCurIdentityList,
 queryDataInfo.DbParamNmIpAddr,
 queryDataInfo.DbParamNmCurUserId,
 CreatorDbParamNm,
 ManagerDbParamNm,
 OwnerDbParamNm);
            return clause;
        }

        #region GetIdentityList

        /// <summary>
        /// Writes the current user's identity ids, comma-separated in list order, as the text of
        /// the response item. The request document is not read.
        /// </summary>
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "itemDom")]
        public static void GetIdentityList(XmlDocument itemDom, XmlDocument responseDom)
        {
            XmlElement responseItem = MakeBordersInternal(responseDom);
            responseItem.InnerText = string.Join(",", Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList.ToArray());
        }

        #endregion

        #region ResetItemAccess

        /// <summary>
        /// Points one item back at its ItemType's default permission. The old permission id is read
        /// before the UPDATE so it can still be examined afterwards. The cached item is cleared so
        /// readers see the new permission. A private old permission is then deleted, and a fault
        /// from that step is left in responseDom in place of the final "ok".
        /// </summary>
        public void ResetItemAccessInternal(XmlDocument itemDom, XmlDocument responseDom)
        {
            XmlElement item = CCO.XML.GetNotNullRequestItem(itemDom);
            ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(item);
            string itemId = CCO.XML.GetNotEmptyId(item);

            string itemTypeName = itemTypeInfo.Name;
            string itemTypePermissionId = itemTypeInfo.Default_permission_id;
            string itemTypeInstanceDataTableName = InnDatabase.GetTableName(itemTypeInfo.Instance_data);
            string itemPermissionId = GetItemPermissionId(itemTypeInfo, itemId);

            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            string qry = "UPDATE " + itemTypeInstanceDataTableName + @"
SET    permission_id = @permission_id 
WHERE  id = @id ";
            parameters.Add("@permission_id", InnovatorDataType.item_, itemTypePermissionId);
            parameters.Add("@id", InnovatorDataType.item_, itemId);
            InnDatabase.ExecuteSQL(qry, parameters);
            CCO.Cache.ClearCachedItemInternal(itemTypeName, itemId);

            // remove private permission if needed
            if (!string.IsNullOrEmpty(itemPermissionId))
            {
                RemovePrivatePermissionInternal(itemPermissionId, responseDom);
                if (XML.HasAnyFault(responseDom))
                {
                    return;
                }
            }

            CCO.XML.MakeResponseMessage(responseDom, "ok");
        }

        /// <summary>
        /// Reads permission_id for one item from its ItemType's instance table. An item that does
        /// not exist gives the empty string, which callers treat as nothing to clean up.
        /// </summary>
        internal string GetItemPermissionId(ItemTypeInfo itemType, string itemId)
        {
            string qry = @"SELECT permission_id 
FROM   " + InnDatabase.GetTableName(itemType.Instance_data) + @"
WHERE  id = @id ";
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, itemId);
            InnovatorDataSet rs = InnDatabase.ExecuteSelectCommand(qry, parameters);
            if (!rs.Eof)
            {
                return Aras.VisualBasic.CompilerServices.Conversions.ToString(rs[0]);
            }
            return "";
        }

        /// <summary>
        /// Returns true only when the Permission row exists and its is_private column converts to
        /// true. A missing row, or a null column through the false default, gives false.
        /// </summary>
        internal bool IsPermissionPrivate(string permissionId)
        {
            string qry = @"SELECT is_private 
FROM   " + InnDatabase.GetTableName("Permission") + @"
WHERE  id = @id ";
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, permissionId);
            InnovatorDataSet rs = InnDatabase.ExecuteSelectCommand(qry, parameters);
            if (!rs.Eof)
            {
                return Aras.VisualBasic.CompilerServices.Conversions.ToBoolean(rs["is_private", false]);
            }
            return false;
        }

        /// <summary>
        /// Deletes the permission only when it is private; shared permissions are left in place. In
        /// both cases the response becomes "ok".
        /// </summary>
        private void RemovePrivatePermissionInternal(string permissionId, XmlDocument responseDom)
        {
            if (!IsPermissionPrivate(permissionId))
            {
                CCO.XML.MakeResponseMessage(responseDom, "ok");
                return;
            }

            CCO.DeleteItem.DeleteItem("Permission", new string[] { permissionId });
            CCO.XML.MakeResponseMessage(responseDom, "ok");
        }

        /// <summary>
        /// Reports whether any row still references permissionId. Unless onlyPermissionId is set, a
        /// link from allowed_permission counts first. It then lists the instance tables of every
        /// item type not named in skipItemTypes and ORs one EXISTS test per table on permission_id,
        /// leaving out rows whose ids are in skipIds. The tests run in batches, and the method
        /// returns true at the first batch that finds a row.
        /// </summary>
        private bool IsPermissionUsed(string permissionId, bool onlyPermissionId, IList skipIds, IList skipItemTypes)
        {
            bool itemFound = false;
            string qry = "SELECT 1 " + InnDatabase.sqlSelectFromNothing();
            InnovatorDataSet rs = null;
            InnovatorDataSet rsTableList = null;
            string permisionsFromTableQry = null;
            var dbParams = new InnovatorDBCommandParameterCollection();
            if (!onlyPermissionId)
            {
                permisionsFromTableQry = qry + @"WHERE EXISTS(SELECT id FROM " + InnDatabase.GetTableName("allowed_permission") + @" WHERE related_id=@id)";
                dbParams.Add("@id", InnovatorDataType.item_, permissionId);
                rsTableList = InnDatabase.ExecuteSelectCommand(permisionsFromTableQry, dbParams);
                if (!rsTableList.Eof)
                {
                    itemFound = true;
                    return itemFound;
                }
            }

            dbParams.Clear();
            if (skipItemTypes.Count < 1)
            {
                permisionsFromTableQry = "SELECT [INSTANCE_DATA] FROM " + InnDatabase.GetTableName("itemtype");
            }
            else
            {
                // Each skipped type name gets its own numbered parameter named by its position in
                // the list, and the trailing ", " is trimmed before the bracket is closed.
                // Example: ["Part", "Document"] gives NOT IN (@skip_ItemType0, @skip_ItemType1).
                permisionsFromTableQry = "SELECT [INSTANCE_DATA] FROM " + InnDatabase.GetTableName("itemtype") + " WHERE [NAME] NOT IN (";
                foreach (object skipItemTypeObj in skipItemTypes)
                {
                    string skipItemTypeStr = Conversions.ToString(skipItemTypeObj);
                    string indexStr = "@skip_ItemType" + Conversions.ToString(skipItemTypes.IndexOf(skipItemTypeStr));
                    permisionsFromTableQry = permisionsFromTableQry + indexStr + ", ";
                    dbParams.Add(indexStr, InnovatorDataType.string_, skipItemTypeStr);
                }

                permisionsFromTableQry = Strings.Left(permisionsFromTableQry, checked(permisionsFromTableQry.Length - 2)) + ")";
            }

            dbParams.Add("@imp_type1", InnovatorDataType.string_, "table");
            dbParams.Add("@imp_type2", InnovatorDataType.string_, "polymorphic");
            rsTableList = InnDatabase.ExecuteSelectCommand(permisionsFromTableQry, dbParams);

            permisionsFromTableQry = qry + @"WHERE ";
            string sqlClause = null;
            int selectNum = 0; // a magic number of 256 is from MSSQL
            dbParams.Clear();
            dbParams.Add("@id", InnovatorDataType.item_, permissionId);
            // Skip-id parameters are bound once, up front, and reused by every batch, because each
            // EXISTS term refers to them by the same positional names.
            foreach (object skipIdObj in skipIds)
            {
                string skipIdStr = Conversions.ToString(skipIdObj);
                dbParams.Add("@skip_id" + Conversions.ToString(skipIds.IndexOf(skipIdStr)), InnovatorDataType.item_, skipIdStr);
            }

            while (!rsTableList.Eof)
            {
                // After 256 terms, the batch runs with the trailing " OR " cut off and the query
                // text restarts. The continue then revisits the current table row without
                // MoveNext, so that row goes into the next batch. Example: 600 tables run as
                // batches of 256, 256 and 88.
                if (selectNum > 255)
                {
                    rs = InnDatabase.ExecuteSelectCommand(Strings.Left(permisionsFromTableQry, checked(permisionsFromTableQry.Length - 4)), dbParams);
                    if (!rs.Eof)
                    {
                        itemFound = true;
                        return itemFound;
                    }

                    permisionsFromTableQry = qry + "WHERE ";
                    selectNum = 0;
                    continue;
                }
                else
                {
                    if (skipIds.Count < 1)
                    {
                        sqlClause = @"EXISTS(SELECT [ID] FROM " + InnDatabase.GetTableName(Conversions.ToString(rsTableList[0])) + @" WHERE [permission_id]=@id ) OR ";
                    }
                    else
                    {
                        sqlClause = @"EXISTS(SELECT [ID] FROM " + InnDatabase.GetTableName(Conversions.ToString(rsTableList[0])) + @" WHERE [PERMISSION_ID]=@id AND [ID] NOT IN (";
                        foreach (object skipIdObj in skipIds)
                        {
                            string skipIdStr = Conversions.ToString(skipIdObj);
                            sqlClause = sqlClause + "@skip_id" + Conversions.ToString(skipIds.IndexOf(skipIdStr)) + ", ";
                        }

                        sqlClause = Strings.Left(sqlClause, checked(sqlClause.Length - 2)) + ")) OR ";
                    }

                    permisionsFromTableQry = permisionsFromTableQry + sqlClause;
                    selectNum = checked(selectNum + 1);
                }

                rsTableList.MoveNext();
            }

            // The final, partial batch runs after the loop. An empty result here means no
            // reference was found in any table.
            rs = InnDatabase.ExecuteSelectCommand(Strings.Left(permisionsFromTableQry, checked(permisionsFromTableQry.Length - 4)), dbParams);
            if (rs.Eof)
            {
                itemFound = false;
            }
            else
            {
                itemFound = true;
            }

            return itemFound;
        }
        #endregion

        #region ResetAllItemsAccess

        /// <summary>
        /// Moves the items of one ItemType off non-default permissions. It first gathers the ids of
        /// items whose permission_id names an existing permission other than the default. For each
        /// such permission, it reassigns those items to the default and deletes the permission, but
        /// only when a default exists and IsPermissionUsed finds no allowed_permission link and no
        /// reference outside this ItemType. Finally it clears the cache for the gathered ids and
        /// answers "ok".
        /// </summary>
        public void ResetAllItemsAccessInternal(XmlDocument itemDom, XmlDocument responseDom)
        {
            var item = CCO.XML.GetNotNullRequestItem(itemDom);
            var itemTypeInfo = CCO.Cache.GetItemTypeFromCache(item);
            string itemTypeName = itemTypeInfo.Name;
            string itemTypeDefaultPermissionId = itemTypeInfo.Default_permission_id;
            string itemTypeTableName = itemTypeInfo.Instance_data;
            string itemTableName = InnDatabase.GetTableName(itemTypeTableName);
            string permissionTableName = InnDatabase.GetTableName("permission");
            InnovatorDatabase innDB = InnDatabase;
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            // The join with the permission table limits results to items whose permission row
            // exists. Without a default permission, no filter on its id is added.
            string qry = " SELECT " + itemTableName + ".id FROM " + itemTableName + ", " + permissionTableName + " WHERE " + permissionTableName + ".id = " + itemTableName + ".permission_id ";
            if (itemTypeDefaultPermissionId != null)
            {
                qry = qry + " AND " + itemTableName + ".permission_id != @id";
                parameters.Add("@id", InnovatorDataType.item_, itemTypeDefaultPermissionId);
            }

            string itemIds = "";
            InnovatorDataSet rs1 = innDB.ExecuteSelectCommand(qry, parameters);
            while (!rs1.Eof)
            {
                if (Operators.CompareString(itemIds, "", false) == 0)
                {
                    itemIds = Conversions.ToString(rs1[0]);
                }
                else
                {
                    itemIds = itemIds + "," + Conversions.ToString(rs1[0]);
                }

                rs1.MoveNext();
            }

            qry = "SELECT DISTINCT " + itemTableName + ".permission_id  FROM " + itemTableName + ", " + permissionTableName + " WHERE " + permissionTableName + ".id = " + itemTableName + ".permission_id ";
            parameters.Clear();
            if (itemTypeDefaultPermissionId != null)
            {
                qry = qry + " AND " + itemTableName + ".permission_id != @id";
                parameters.Add("@id", InnovatorDataType.item_, itemTypeDefaultPermissionId);
            }

            rs1 = innDB.ExecuteSelectCommand(qry, parameters);
            while (!rs1.Eof)
            {
                string permissionId = Conversions.ToString(rs1[0]);
                ArrayList ItemTypeNames = new ArrayList();
                ItemTypeNames.Add(itemTypeName);
                // Only this ItemType is excluded from the usage scan. A permission shared with
                // other item types therefore survives, and the items here keep it.
                if (!IsPermissionUsed(permissionId, false, new ArrayList(), ItemTypeNames) && !string.IsNullOrEmpty(itemTypeDefaultPermissionId))
                {
                    parameters.Clear();
                    qry = "UPDATE " + InnDatabase.GetTableName(itemTypeTableName) + " SET permission_id=@permission_id WHERE permission_id=@permission_id_def";
                    parameters.Add("@permission_id", InnovatorDataType.item_, itemTypeDefaultPermissionId);
                    parameters.Add("@permission_id_def", InnovatorDataType.item_, permissionId);
                    innDB.ExecuteSQL(qry, parameters);
                    CCO.DeleteItem.DeleteItem("Permission", new string[] { permissionId });
                }

                rs1.MoveNext();
            }

            // itemIds was built above as a comma-joined string, so splitting it recovers the ids
            // whose cache entries must be cleared.
            var ids = itemIds.Split(',');
            for (var i = 0; i <= Information.UBound(ids, 1); i++)
            {
                CCO.Cache.ClearCachedItemInternal(itemTypeName, ids[i]);
            }

            CCO.XML.MakeResponseMessage(responseDom, "ok");
        }

        #endregion

        /// <summary>
        /// Reads the "Relationship Access Control" variable once per session and keeps "on" or
        /// "off" in the session. Only the exact value "on" turns it on, and a missing variable
        /// means "off".
        /// </summary>
        public string GetRelationshipLevelAccessControl()
        {
            if (Operators.CompareString(Conversions.ToString(CCO.SessionII["relationshipLevelAccessControl"]), "", false) == 0)
            {
                VarInfo varInfo = CCO.Cache.GetVarInfoFromCache("Relationship Access Control", null);
                if (varInfo == null)
                {
                    CCO.SessionII["relationshipLevelAccessControl"] = "off";
                }
                else
                {
                    string sValue = varInfo.Value;
                    if (Operators.CompareString(sValue, "on", false) == 0)
                    {
                        CCO.SessionII["relationshipLevelAccessControl"] = "on";
                    }
                    else
                    {
                        CCO.SessionII["relationshipLevelAccessControl"] = "off";
                    }
                }
            }

            return Conversions.ToString(CCO.SessionII["relationshipLevelAccessControl"]);
        }

        #region SetIdentityAccess

        /// <summary>
        /// Grants or revokes one access flag for an identity on a single item by giving the item
        /// its own private permission. The ItemType must allow private permissions, and the caller
        /// needs can_change_access on the item. A non-private current permission is copied first.
        /// The identity's Access row is then added, changed or deleted, and the item element's
        /// permission_id is set to the permission used.
        /// </summary>
        public void SetIdentityAccess(XmlElement item, string identityName, string accessType, bool accessValue)
        {
            // Only these four values pass, which matters because accessType is later placed into
            // SQL as a column name after the can_ prefix.
            if (!string.Equals(accessType, "get", StringComparison.Ordinal)
                && !string.Equals(accessType, "update", StringComparison.Ordinal)
                && !string.Equals(accessType, "delete", StringComparison.Ordinal)
                && !string.Equals(accessType, "change_access", StringComparison.Ordinal))
            {
                CCO.Utilities.RollbackTransactionsAndThrowException("\"" + accessType + "\" is not a supported access type");
                return;
            }

            accessType = "can_" + accessType;
            string itemId = CCO.XML.GetNotEmptyId(item);
            ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(item);
            string itemTypeName = itemTypeInfo.Name;
            string itemTableName = InnDatabase.GetTableName(itemTypeInfo.Instance_data);
            bool allowsPrivatePermissions = itemTypeInfo.Allow_private_permission;

            if (!allowsPrivatePermissions)
            {
                CCO.Utilities.RollbackTransactionsAndThrowException("ItemType " + itemTypeName + " does not allow private permissions for isntances");
                return;
            }

            var dummyDom = CreateXMLDocument();
            CheckPermissions(itemTypeInfo, new[] { itemId }, PermissionType.can_change_access);

            // get permission id for the item
            InnovatorDatabase innDB = InnDatabase;
            // The identity is resolved by name from the cache. Its id serves as the related_id of
            // the Access rows examined below.
            IdentityInfo identityInfo = CCO.Cache.GetIdentityInfoFromCache(CriteriaType.Name, identityName);
            string identityId = identityInfo.Id;

            string permissionTableName = InnDatabase.GetTableName("Permission");
            // The join with the Permission table yields is_private, which defaults to '0'. An item
            // with no matching row is reported as not found.
            string qry = @"SELECT it.permission_id           permission_id, 
       " + InnDatabase.sqlNull() + @"(pt.is_private, '0') is_private 
FROM   " + itemTableName + @" it, 
       " + permissionTableName + @" pt 
WHERE  it.id = @id 
       AND it.permission_id = pt.id ";
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, itemId);
            InnovatorDataSet rs = innDB.ExecuteSelectCommand(qry, parameters);
            if (rs.Eof)
            {
                CCO.Utilities.RollbackTransactionsAndThrowException(itemTypeName + " with id \"" + itemId + "\" not found");
                return;
            }

            string permissionId = Conversions.ToString(rs["permission_id"]);
            bool isPermissionPrivate = Conversions.ToBoolean(rs["is_private", false]);

            var tempDom = CreateXMLDocument();

            // clone permission if it's not private
            if (!isPermissionPrivate)
            {
                // CopyItemInternal duplicates the shared permission, and the copy's id is read
                // from the response. The copy is marked private, gets its own id as name and
                // keyed_name, and is assigned to the item, so later flag changes affect only this
                // item's copy.
                dummyDom.LoadXml("<Item type='Permission' id='" + permissionId + "' />");
                CCO.ExportImport.CopyItemInternal(dummyDom, tempDom);
                if (XML.HasAnyFault(tempDom))
                {
                    CCO.Utilities.RollbackTransactionsAndThrowException(XML.GetHumanReadableFaultMessage(tempDom));
                    return;
                }

                XmlElement responseItem = CCO.XML.GetNotNullResponseItem(tempDom);
                permissionId = responseItem.GetAttribute("id");
                qry = "UPDATE " + permissionTableName + " SET [is_private]='1', [name]=@permission_id, [keyed_name]=@permission_id WHERE [id]=@permission_id";
                parameters.Clear();
                parameters.Add("@permission_id", InnovatorDataType.item_, permissionId);
                innDB.ExecuteSQL(qry, parameters);
                qry = "UPDATE " + itemTableName + " SET [permission_id]=@permission_id WHERE [id]=@id";
                parameters.Add("@id", InnovatorDataType.item_, itemId);
                innDB.ExecuteSQL(qry, parameters);
            }

            // check if access for the identity exist
            qry = @"SELECT SUM(CAST(" + InnDatabase.sqlNull() + @"(" + accessType + @",'0') AS INTEGER)) curr_value,
    SUM(CAST(" + InnDatabase.sqlNull() + @"(can_change_access,'0') AS INTEGER) +
        CAST(" + InnDatabase.sqlNull() + @"(can_get,'0') AS INTEGER) +
        CAST(" + InnDatabase.sqlNull() + @"(can_update,'0') AS INTEGER) +
        CAST(" + InnDatabase.sqlNull() + @"(can_delete,'0') AS INTEGER)) total_sum 
 FROM " + InnDatabase.GetTableName("ACCESS") + @"
 WHERE source_id=@source_id
    AND related_id=@related_id";
            // curr_value sums the requested flag and total_sum sums all four flags over the rows
            // for this permission and identity. With no rows, SUM yields NULL, which
            // existingRecord treats as no record.
            parameters.Clear();
            parameters.Add("@source_id", InnovatorDataType.item_, permissionId);
            parameters.Add("@related_id", InnovatorDataType.item_, identityId);
            rs = innDB.ExecuteSelectCommand(qry, parameters);
            bool existingRecord = !rs.Eof && !Information.IsDBNull(rs["curr_value"]);
            long currValue = 0;
            long totalSum = 0;
            if (existingRecord)
            {
                currValue = Conversions.ToLong(rs["curr_value"]);
                totalSum = Conversions.ToLong(rs["total_sum"]);
            }

            string accVal = null;
            parameters.Clear();
            if (accessValue)
            {
                accVal = "1";
            }
            else
            {
                accVal = "0";
            }

            if (existingRecord)
            {
                // A row is written only when the flag actually changes. Example: a row with only
                // can_get at 1 has curr_value 1 and total_sum 1, so revoking get deletes the row.
                // With can_update also at 1, the total is 2, and only can_get is set to 0.
                // Granting a flag already at 1 writes nothing.
                if ((Operators.CompareString(accVal, "0", false) == 0 && currValue > 0)
                    || (Operators.CompareString(accVal, "1", false) == 0 && currValue == 0))
                // modify access record only if this change modify mentioned acces
                {
                    if (Operators.CompareString(accVal, "0", false) == 0 && totalSum == currValue)
                    {
                        qry = "DELETE FROM " + InnDatabase.GetTableName("ACCESS") + " WHERE [source_id]=@source_id AND [related_id]=@related_id";
                    }
                    else
                    {
                        qry = "UPDATE " + InnDatabase.GetTableName("ACCESS") + " SET " + accessType + "=@access_type  WHERE [source_id]=@source_id AND [related_id]=@related_id";
                        parameters.Add("@access_type", InnovatorDataType.item_, accVal);
                    }

                    parameters.Add("@source_id", InnovatorDataType.item_, permissionId);
                    parameters.Add("@related_id", InnovatorDataType.item_, identityId);
                    innDB.ExecuteSQL(qry, parameters);
                }
            }
            else
            {
                // With no existing row, a revoke needs nothing. A grant adds an Access item with
                // all four flags at 0 and then sets the requested one to 1.
                if (Operators.CompareString(accVal, "1", false) == 0)
                // add new access only if specified access value is true
                {
                    dummyDom.LoadXml("<Item type='Access' action='add'>" + "<source_id>" + permissionId + "</source_id>" + "<related_id>" + identityId + "</related_id>" + "<can_get>0</can_get>" + "<can_update>0</can_update>" + "<can_change_access>0</can_change_access>" + "<can_delete>0</can_delete></Item>");
                    XML.SetItemProperty(dummyDom.DocumentElement, accessType, "1");
                    AddItemInternal(dummyDom, tempDom);
                    if (XML.HasAnyFault(tempDom))
                    {
                        CCO.Utilities.RollbackTransactionsAndThrowException(XML.GetHumanReadableFaultMessage(tempDom));
                        return;
                    }
                }
            }

            XML.SetItemProperty(item, "permission_id", permissionId);
        }

        #endregion

        /// <summary>
        /// Reads the item's permission_id from the database and fetches that Permission through
        /// GetItemInternal with levels='1' and config_path='Access', returning the response item. A
        /// fault goes to RollbackTransactionsAndThrowException.
        /// </summary>
        public XmlElement GetPermission(XmlElement item)
        {
            XmlElement retVal = null;
            retVal = null;
            string itemId = CCO.XML.GetNotEmptyId(item);
            ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(item);
            InnovatorDataSet rs = DB.GetItemInfoFromDatabase(InnDatabase, CCO.ErrorLookup, itemTypeInfo, new string[] { "permission_id" }, new ItemCriteria(CCO.ErrorLookup, "id", new[] { itemId }));
            string permissionId = Conversions.ToString(rs["permission_id"]);

            XmlDocument dummyDom = CreateXMLDocument();
            XmlDocument tempDom = CreateXMLDocument();

            dummyDom.LoadXml("<Item type='Permission' id='" + permissionId + "' levels='1' config_path='Access' />");
            CCO.GetItem.GetItemInternal(dummyDom, tempDom);
            if (XML.HasAnyFault(tempDom))
            {
                CCO.Utilities.RollbackTransactionsAndThrowException(XML.GetHumanReadableFaultMessage(tempDom));
                return retVal;
            }

            retVal = CCO.XML.GetNotNullResponseItem(tempDom);
            return retVal;
        }

        #region ValidateUser

        /// <summary>
        /// Answers a validate request with the current user's id and a user_type of "admin" for
        /// root or Administrators members, "user" otherwise. When an i18n session context exists,
        /// its public properties are added to the same item, and debug details are logged last.
        /// </summary>
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "validateDom")]
        public void ValidateUser(XmlDocument validateDom, XmlDocument responseDom)
        {
            if (responseDom == null)
            {
                throw new ArgumentNullException("responseDom");
            }

            XmlNode id = XML.MakeResponseId(responseDom, this.GetUserID());
            XmlNode item = id.ParentNode;
            XmlNode userType = item.AppendChild(responseDom.CreateElement("user_type"));

            if (UserHasRootOrAdminIdentityInternal())
            {
                userType.InnerText = "admin";
            }
            else
            {
                userType.InnerText = "user";
            }

            I18nSessionContext iSessionContext = I18nSessionContext.Current;
            if (iSessionContext != null)
            {
                iSessionContext.GetPublicPropsAsXmlDoc(this.CCO, item);
            }

            DebugLogUserInfo();
        }

        /// <summary>
        /// Creates XmlElement innerxml to create new CheckUpdateInfo request.
        /// </summary>
        /// <param name="responseDom">The response DOM.</param>
        /// <exception cref="System.ArgumentNullException">responseDom</exception>
        internal void GetCheckUpdateInfo(XmlDocument responseDom)
        {
            if (responseDom == null)
            {
                throw new ArgumentNullException("responseDom");
            }

            XmlDocument body = null;

            // When an update is needed, the encrypted package from GetCheckUpdateInfo goes into
            // the response. Otherwise an UpdateNotNeeded element carries only the server version
            // text.
            if (VersionConfig.IsUpdateNeeded())
            {
                body = GetCheckUpdateInfo();
            }
            else
            {
                body = XML.CreateNewXMLDocument();
                var updateNotNeeded = body.CreateElement("UpdateNotNeeded");
                var serverInfo = VersionConfig.GetServerInfo(this.CCO);
                updateNotNeeded.AppendChild(body.CreateTextNode(serverInfo.SelectSingleNode("ServerInfo/Version").InnerText));

                body.AppendChild(updateNotNeeded);
            }

            XmlElement responseItem = MakeBordersInternal(responseDom);
            responseItem.AppendChild(responseItem.OwnerDocument.ImportNode(body.DocumentElement, true));
        }

        /// <summary>
        /// Assembles ServerInfo and UserInfo under CheckUpdateInfo and reads the version before the
        /// document is encrypted. It returns a document whose Info holds the RijndaelAlgorithm
        /// ciphertext of the whole body, next to the Key, IV and plain Version values.
        /// </summary>
        private XmlDocument GetCheckUpdateInfo()
        {
            var newBody = XML.CreateNewXMLDocument();
            var checkUpdateInfo = newBody.CreateElement("CheckUpdateInfo");
            var serverInfo = VersionConfig.GetServerInfo(CCO);
            var userInfo = GetUserInfoForUpdate();

            checkUpdateInfo.AppendChild(checkUpdateInfo.OwnerDocument.ImportNode(serverInfo.DocumentElement, true));
            checkUpdateInfo.AppendChild(checkUpdateInfo.OwnerDocument.ImportNode(userInfo.DocumentElement, true));
            newBody.AppendChild(checkUpdateInfo);

            var version = newBody.SelectSingleNode("//CheckUpdateInfo/ServerInfo/Version").InnerText;
            var encryptedInfo = RijndaelAlgorithm.EncryptToString(newBody.OuterXml);

            var result = XML.CreateNewXMLDocument();
            var xmlNavigator = result.CreateNavigator();
            xmlNavigator.AppendChildElement("", "CheckUpdateInfo", "", "");
            xmlNavigator.MoveToChild("CheckUpdateInfo", "");
            xmlNavigator.AppendChildElement("", "Info", "", Conversions.ToString(encryptedInfo));
            xmlNavigator.AppendChildElement("", "Key", "", Conversions.ToString(RijndaelAlgorithm.Key));
            xmlNavigator.AppendChildElement("", "IV", "", Conversions.ToString(RijndaelAlgorithm.IV));
            xmlNavigator.AppendChildElement("", "Version", "", version);

            return result;
        }

        /// <summary>
        /// Builds the UserInfo element with the total and active user counts. When the current
        /// database appears in the server's configured list, its zero-based position is added as
        /// dbIndex. Example: a list of A, B, C with current database "b" gives dbIndex 1, because
        /// ids are compared ignoring case.
        /// </summary>
        private XmlDocument GetUserInfoForUpdate()
        {
            var result = XML.CreateNewXMLDocument();
            var xmlNavigator = result.CreateNavigator();
            xmlNavigator.AppendChildElement("", "UserInfo", "", "");
            xmlNavigator.MoveToChild("UserInfo", "");

            //get databaseIndex
            int databaseIndex = -1;
            int i = 0;
            var dbName = CCO.DB.DatabaseName;
            var databaseList = XML.CreateNewXMLDocument();
            databaseList.LoadXml(InnovatorServerConfig.GetServerConfig().GetDBListAsXml());
            foreach (XmlNode database in databaseList.DocumentElement.ChildNodes)
            {
                if (string.Equals(database.Attributes["id"].Value, dbName, StringComparison.OrdinalIgnoreCase))
                {
                    databaseIndex = i;
                    break;
                }

                i++;
            }

            //get total users count and active users count
            int totalUserCount;
            int activeUserCount = GetTotalAndActiveUsersCount(CCO.DB.InnDatabase, out totalUserCount);
            xmlNavigator.AppendChildElement("", "user_count", "", Conversions.ToString(totalUserCount));
            xmlNavigator.AppendChildElement("", "activeUser_count", "", Conversions.ToString(activeUserCount));
            if (databaseIndex != -1)
            {
                xmlNavigator.AppendChildElement("", "dbIndex", "", Conversions.ToString(databaseIndex));
            }

            return result;
        }

        /// <summary>
        /// Returns only the active count and discards the total.
        /// </summary>
        internal static int GetActiveUsersCount(IInnovatorDatabase innovatorDatabase)
        {
            int dummy;
            return GetTotalAndActiveUsersCount(innovatorDatabase, out dummy);
        }

        /// <summary>
        /// Counts users grouped by logon_enabled. Every group adds to totalUserCount; only the
        /// group with value 1 adds to the returned active count. Example: groups (1, 40) and (0,
        /// 10) give a total of 50 and an active count of 40. The additions are checked, so an
        /// overflow throws.
        /// </summary>
        private static int GetTotalAndActiveUsersCount(IInnovatorDatabase innovatorDatabase, out int totalUserCount)
        {
            totalUserCount = 0;
            int activeUsersCount = 0;
            var rs = innovatorDatabase.ExecuteSelectCommand(@"SELECT LOGON_ENABLED logon_enabled, COUNT(LOGON_ENABLED) count_by_logon_enabled
FROM   innovator.[USER] 
GROUP BY LOGON_ENABLED", new InnovatorDBCommandParameterCollection());
            while (!rs.Eof)
            {
                totalUserCount = checked(totalUserCount + Conversions.ToInteger(rs["count_by_logon_enabled"]));
                if (Conversions.ToInteger(rs["logon_enabled"]) == 1)
                {
                    activeUsersCount = checked(activeUsersCount + Conversions.ToInteger(rs["count_by_logon_enabled"]));
                }

                rs.MoveNext();
            }
            return activeUsersCount;
        }
        #endregion

        /// <summary>
        /// Writes the user, session, assembly, machine and selected server variables to the debug
        /// log. It does nothing unless debug logging is on.
        /// </summary>
        public void DebugLogUserInfo()
        {
            if (CCO.Logger.debuglogp())
            {
                CCO.Logger.debuglog("GetUserID", CCO.Variables.GetUserID());
                CCO.Logger.debuglog("GetLoginName", CCO.Variables.GetLoginName());
                CCO.Logger.debuglog("GetUserIPAddr", CCO.Variables.GetUserIPAddr());
                CCO.Logger.debuglog("DatabaseName", CCO.DB.DatabaseName);
                CCO.Logger.debuglog("arasSESSID", CCO.SessionII.ArasSessionId);
                CCO.Logger.debuglog("ExecutingAssembly", Assembly.GetExecutingAssembly().GetName().FullName);
                CCO.Logger.debuglog("MachineName", Utilities.ServerMashineName());
                string[] logs = new[]
                {
                    "LOCAL_ADDR", "APPL_MD_PATH", "PATH_TRANSLATED",
                    "HTTP_HOST", "URL", "SERVER_NAME", "SERVER_PORT", "SERVER_PORT_SECURE",
                    "SERVER_PROTOCOL", "SERVER_SOFTWARE", "HTTP_USER_AGENT", "AUTH_TYPE", "AUTH_USER",
                    "LOGON_USER", "REMOTE_USER"
                };
                foreach (string log in logs)
                {
                    CCO.Logger.debuglog(log, CCO.ContextII.ServerVariables[log]);
                }
            }
        }

        /// <summary>
        /// Returns quietly for members of the root or Administrators identities. Anyone else gets
        /// the "Privileged [operation] not allowed" error through
        /// RollbackTransactionsAndThrowException.
        /// </summary>
        public void ErrorIfNotSuperUser(string operation)
        {
            if (UserHasRootOrAdminIdentityInternal())
            {
                return;
            }

            CCO.Utilities.RollbackTransactionsAndThrowException("Privileged [" + operation + "] not allowed for user");
        }

        /// <summary>
        /// Method execution is allowed when the user's identity list contains the method's
        /// ExecutionAllowedTo identity as an exact entry, or when the user has the root identity.
        /// Otherwise it throws a general server fault naming the method.
        /// </summary>
        internal static void CheckPermissions4MethodExecution(CacheMethodInfo method)
        {
            if (IdentityListHasId(Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList, new[] { method.ExecutionAllowedTo }))
            {
                return;
            }

            if (UserHasRootIdentityInternal() == true)
            {
                return;
            }
            throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "Insufficient permissions for method execution [" + method.Name + "].");
        }

        /// <summary>
        /// Returns the id of the Identity with this name, or null when no row matches.
        /// </summary>
        public string GetIdentityIDbyNameFromDB(string name)
        {
            string identityId = null;
            identityId = null;
            string qry = "SELECT id " + @"
FROM   " + InnDatabase.GetTableName("IDENTITY") + @"
WHERE  name = @name ";
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@name", InnovatorDataType.string_, name);
            InnovatorDataSet rs = InnDatabase.ExecuteSelectCommand(qry, parameters);
            if (!rs.Eof)
            {
                identityId = Conversions.ToString(rs["id"]);
            }

            return identityId;
        }

        /// <summary>
        /// Performs the same lookup through CacheDriverStringToString under the
        /// "GetIdentityIDbyName" key, with GetIdentityIDbyNameFromDB as the loader.
        /// </summary>
        public string GetIdentityIDbyName(string name)
        {
            return CCO.Cache.CacheDriverStringToString("GetIdentityIDbyName", GetIdentityIDbyNameFromDB, name);
        }

        /// <summary>
        /// Binds the creator, manager and owner system identity ids only for parameter names not
        /// already present, so it can run on a collection that already holds them.
        /// </summary>
        internal static void AddCreatorManagerOwnerIdsIfNeed(InnovatorDBCommandParameterCollection dbParams)
        {
            if (dbParams[CreatorDbParamNm] == null)
            {
                dbParams.Add(CreatorDbParamNm, InnovatorDataType.item_).Value = SysIdentities.Creator;
            }

            if (dbParams[ManagerDbParamNm] == null)
            {
                dbParams.Add(ManagerDbParamNm, InnovatorDataType.item_).Value = SysIdentities.Manager;
            }

            if (dbParams[OwnerDbParamNm] == null)
            {
                dbParams.Add(OwnerDbParamNm, InnovatorDataType.item_).Value = SysIdentities.Owner;
            }
        }

        #region IdentityList Utilities and static access to them

        /// <summary>
        /// Tests identityList as one string with Contains, so a match is any occurrence of id1
        /// within the text. A null list throws, and an empty or null id1 is never found.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "HasId")]
        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public bool IdentityListHasId(string identityList, string id1)
        {
            if (identityList == null)
            {
                throw new ArgumentNullException("identityList");
            }

            if (string.IsNullOrEmpty(id1))
            {
                return false;
            }

            return identityList.Contains(id1);
        }

        [SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "HasId")]
        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public bool IdentityListHasId(string identityList, string id1, string id2)
        {
            return IdentityListHasId(identityList, new[] { id1, id2 });
        }

        /// <summary>
        /// Returns true when any of the ids occurs within the identity string; an empty ids array
        /// gives false.
        /// </summary>
        internal static bool IdentityListHasId(string identityList, string[] ids)
        {
            return ids.Any(id => identityList.Contains(id));
        }

        /// <summary>
        /// List form: at least one id must equal an entry of the list exactly.
        /// </summary>
        internal static bool IdentityListHasId(List<string> identityList, params string[] ids)
        {
            return ids.Any(id => identityList.Contains(id));
        }

        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public bool UserHasRootIdentity()
        {
            return UserHasRootIdentityInternal();
        }

        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public bool UserHasAdminIdentity()
        {
            return UserHasAdminIdentityInternal();
        }

        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public bool UserHasRootOrAdminIdentity()
        {
            return UserHasRootOrAdminIdentityInternal();
        }

        /// <summary>
        /// Root means the Super_User system identity. The admin test uses Administrators, and the
        /// combined test accepts either.
        /// </summary>
        internal static bool UserHasRootIdentityInternal()
        {
            return IdentityListHasId(Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList, new[] { SysIdentities.Super_User });
        }

        internal static bool UserHasAdminIdentityInternal()
        {
            return IdentityListHasId(Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList, new[] { SysIdentities.Administrators });
        }

        internal static bool UserHasRootOrAdminIdentityInternal()
        {
            return IdentityListHasId(Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList, new[] { SysIdentities.Super_User, SysIdentities.Administrators });
        }

        #endregion //IdentityList Utilities and static access to them

        /// <summary>
        /// Ends a session's license accounting, and does nothing when there is no entry under this
        /// key. Otherwise the licenses taken during the session are released and the entry is
        /// removed. For limited license types, lic_count is then raised by one under the lock, but
        /// never above lic_max.
        /// </summary>
        internal void RemoveSessionFromApp(string tmpSessId)
        {
            if (CCO.ApplicationII[tmpSessId] == null)
            {
                return;
            }

            LicenseManager.ReleaseAllLicensesConsumedInSpecificSession(tmpSessId);
            CCO.ApplicationII.Remove(tmpSessId);
            if (IsLockRequired())
            {
                CCO.ApplicationII.Lock();
                if ((Conversions.ToInteger(CCO.ApplicationII["lic_count"]) < Conversions.ToInteger(CCO.ApplicationII["lic_max"])))
                {
                    CCO.ApplicationII["lic_count"] = checked(Conversions.ToInteger(CCO.ApplicationII["lic_count"]) + 1);
                }
                
                CCO.ApplicationII.Unlock();
            }
        }

        /// <summary>
        /// Limited licensing, and with it locked license counting, applies to every lic_type except
        /// exactly "Unlimited" and "Verified".
        /// </summary>
        internal bool IsLockRequired()
        {
            string type = Conversions.ToString(CCO.ApplicationII["lic_type"]);
            return (!string.Equals(type, "Unlimited", StringComparison.Ordinal))
                && (!string.Equals(type, "Verified", StringComparison.Ordinal));
        }

        // this method updates one or more items in one ItemType with one SQL query
        // then removes outdated info from cache
        internal void UpdateItemsPermission(ItemTypeInfo itemTypeDef, string[] itemIds, string permissionToSet)
        {
            // An empty permission id leaves all items untouched. Otherwise the items get the new
            // permission_id, with the current user as modifier and the database time as
            // modification time. Their cache entries are dropped, and relationships that use
            // source access follow through UpdateRelationshipsPerms.
            if (string.IsNullOrEmpty(permissionToSet))
            {
                return;
            }

            ItemCriteria idListCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", itemIds);

            String updateClause = @"UPDATE " + itemTypeDef.TableName(InnDatabase) + @"
SET    modified_by_id = @modified_by_id, 
       modified_on = " + InnDatabase.sqlNow() + @"
, permission_id=@permission_id";
            var dbParams = new InnovatorDBCommandParameterCollection(idListCriteria);
            dbParams.Add("@modified_by_id", InnovatorDataType.item_, CCO.Variables.GetUserID());
            dbParams.Add("@permission_id", InnovatorDataType.item_, permissionToSet);
            updateClause += " WHERE " + idListCriteria.SqlClause;
            InnDatabase.ExecuteSQL(updateClause, dbParams);
            CCO.Cache.ClearCachedItem(itemTypeDef.Name, itemIds);
            CCO.Permissions.UpdateRelationshipsPerms(CCO.Cache, CCO.ErrorLookup, CCO.DB.InnDatabase, itemTypeDef.Id, itemIds, permissionToSet, true, new Dictionary<string, string>());
        }

        /// <summary>
        /// Copies a new permission from source items down to their relationship rows whose types
        /// use source access, then repeats the process for each updated relationship type's own
        /// relationships. Rows of all qualifying types are read in one UNION ALL query. One UPDATE
        /// per type then sets PERMISSION_ID and any extra columns from propsForUpdate.
        /// </summary>
        internal void UpdateRelationshipsPerms(Cache cache, IErrorLookup errorLookup, IInnovatorDatabase connection,
            string itemTypeId, string[] idList, string newPermissionId, bool includeForAll, Dictionary<string, string> propsForUpdate)
        {
            var RelTypesList = cache.GetRelTypesListFromCache(itemTypeId, includeForAll);
            if (RelTypesList.Count == 0)
            {
                return;
            }
            
            var criteria = new ItemCriteria(errorLookup, null, idList);
            // The criteria parameters for the source ids are bound first, and the @index_
            // parameters are added beside them for the union query.
            var dbParams = new InnovatorDBCommandParameterCollection(criteria);
            var queryList = new List<string>();
            for (var i = 0; i <= RelTypesList.Count - 1; i++)
            {
                var relDef = RelTypesList[i];
                if (relDef.Use_src_access)
                {
                    // The index goes in as an integer parameter and comes back as relship_idx, so
                    // each result row maps back to RelTypesList[i]. Example: types at positions 0
                    // and 2 that use source access give parts tagged @index_0 and @index_2.
                    var paramName = "@index_" + Conversions.ToString(i);
                    dbParams.Add(paramName, InnovatorDataType.integer_, i);
                    queryList.Add(" SELECT [ID], \r\n        [SOURCE_ID], \r\n        " + paramName + " AS relship_idx \r\n" +
                                   " FROM " + connection.GetTableName(relDef.Instance_data));
                }
            }

            if (queryList.Count == 0)
            {
                return;
            }

            string qry = "SELECT a.id, \r\n       a.relship_idx \r\nFROM   (" + string.Join(" UNION ALL ", queryList.ToArray()) + ") AS A ";
            // A criteria of the id-list kind is joined as a derived table on source_id. Any other
            // criteria form is compared directly with A.[SOURCE_ID].
            if (criteria.CriteriaType == ItemCriteriaType.Idlist)
            {
                qry = qry + "       INNER JOIN " + criteria.SqlClause + " AS B\r\n         ON A.source_id = B.ID ";
            }
            else
            {
                qry = qry + " WHERE A.[SOURCE_ID] = " + criteria.SqlClause;
            }

            var rs = connection.ExecuteSelectCommand(qry, dbParams);
            if (rs.Eof)
            {
                return;
            }

            // Groups the relationship ids by type index, so each relationship table gets a single
            // UPDATE.
            var relIndexToItemIds = new Dictionary<int, List<string>>();
            List<string> ids = null;
            while (!rs.Eof)
            {
                var id = Conversions.ToString(rs["id"]);
                var relShipIndex = Conversions.ToInteger(rs["relship_idx"]);
                if (!relIndexToItemIds.TryGetValue(relShipIndex, out ids))
                {
                    ids = new List<string>(rs.RowsNumber - 1);
                    relIndexToItemIds.Add(relShipIndex, ids);
                }
                
                ids.Add(id);
                rs.MoveNext();
            }

            // actual updating is going
            qry = "UPDATE {0}" + @"
SET [PERMISSION_ID] = @permission_id";
            // Each propsForUpdate key becomes both a column name and a parameter name. {0} and {1}
            // are left for each type's table name and id clause. Example: key "state" with value
            // "x" adds ", [state] = @state" and binds @state to "x".
            foreach(KeyValuePair<string,string> kv in propsForUpdate)
            {
                qry += ",\r\n" + string.Format(CultureInfo.InvariantCulture, "[{0}] = @{0}", kv.Key);
            }
            qry += "\r\nWHERE {1}";
            foreach (KeyValuePair<int, List<string>> pair in relIndexToItemIds)
            {
                var relDef = RelTypesList[pair.Key];
                idList = pair.Value.ToArray();
                criteria = new ItemCriteria(errorLookup, "[ID]", idList);
                string clause = string.Format(CultureInfo.InvariantCulture, qry,
                    connection.GetTableName(relDef.Instance_data), criteria.SqlClause);
                // Parameters are rebuilt for each type, because each UPDATE binds its own id list.
                dbParams.Clear();
                dbParams.Add(criteria);
                dbParams.Add("@permission_id", InnovatorDataType.item_, newPermissionId);
                foreach (KeyValuePair<string, string> kv in propsForUpdate)
                {
                    dbParams.Add("@" + kv.Key, InnovatorDataType.item_, kv.Value);
                }
                connection.ExecuteSQL(clause, dbParams);

                // The recursion passes the updated relationship ids as the new source ids. It
                // includes for-all relationship types only when this type has a Source_id.
                UpdateRelationshipsPerms(cache, errorLookup, connection, relDef.Relationship_id, 
                    idList, newPermissionId, !string.IsNullOrEmpty(relDef.Source_id), propsForUpdate);
            }
        }

        #region "Obsolete methods"

        /// <summary>
        /// Returns true when CheckPermissions passes for the id and the named permission type. A
        /// denial surfaces as the exception from CheckPermissions, not as false.
        /// </summary>
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "outDom")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#")]
        [Obsolete(@"Obsolete since 9.3 SP6. Do not use in core.")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "3#")]
        public bool GetPermissions(string itemId, string itemTypeId, string permissionType, XmlDocument outDom)
        {
            var itemTypeDef = CCO.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeId, itemTypeId);
            CheckPermissions(itemTypeDef, new string[] { itemId }, StringToPermissionType(permissionType));
            return true;
        }

        /// <summary>
        /// Validates every argument, resolves the ItemType by its name attribute and splits
        /// identityList on commas. It then evaluates the permission for that list instead of the
        /// current user's.
        /// </summary>
        [Obsolete(@"Do not use in server core.")]
        public bool GetPermissionsEx(XmlElement itemType, string itemId, string identityList, string permissionType)
        {
            if (itemType == null)
            {
                throw new ArgumentNullException("itemType");
            }

            if (itemId == null)
            {
                throw new ArgumentNullException("itemId");
            }

            if (identityList == null)
            {
                throw new ArgumentNullException("identityList");
            }

            if (permissionType == null)
            {
                throw new ArgumentNullException("permissionType");
            }

            var itemTypeDef = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, itemType.GetAttribute("name"));
            bool hasPermission = GetPermissionsEx(itemTypeDef, itemId, new List<string>(identityList.Split(',')), StringToPermissionType(permissionType), null);
            return hasPermission;
        }

        [Obsolete(@"Obsolete since 9.3 SP6. Do not use in core.")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        public void ResetItemAccess(ref XmlDocument itemDom, ref XmlDocument responseDom)
        {
            ResetItemAccessInternal(itemDom, responseDom);
        }

        [Obsolete(@"Obsolete since 9.3 SP6. Do not use in core.")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        public void RemovePrivatePermission(ref string permissionId, ref XmlDocument responseDom)
        {
            RemovePrivatePermissionInternal(permissionId, responseDom);
        }

        /// <summary>
        /// Points the item at the Permission named "Empty Permission" and clears its cache entry.
        /// It then deletes the item's previous permission when that was private; the response of
        /// that step goes into a document that is discarded.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [Obsolete(@"Obsolete since 9.3 SP6. Do not use in core.")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        public void RemoveItemAccesses(ref string itemId, ref string itemTypeName)
        {
            ItemTypeInfo IT = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, itemTypeName);
            string itemInstanceDataTableName = IT.Instance_data;
            string itemPermissionId = GetItemPermissionId(IT, itemId);
            string qry = @" UPDATE " + InnDatabase.GetTableName(itemInstanceDataTableName) + @" SET [permission_id]=(
   SELECT [id] FROM " + InnDatabase.GetTableName("PERMISSION") + @"
   WHERE [name]=@name)
  WHERE id=@id";
            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, itemId);
            parameters.Add("@name", InnovatorDataType.string_, "Empty Permission");
            InnDatabase.ExecuteSQL(qry, parameters);

            CCO.Cache.ClearCachedItemInternal(itemTypeName, itemId);

            // remove private permission if needed
            if (Operators.CompareString(itemPermissionId, "", false) != 0)
            {
                XmlDocument tempDom = null;
                tempDom = CreateXMLDocument();
                RemovePrivatePermissionInternal(itemPermissionId, tempDom);
            }
        }

        [Obsolete(@"Obsolete since 9.3 SP6. Do not use in core.")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        public void ResetAllItemsAccess(ref XmlDocument itemDom, ref XmlDocument responseDom)
        {
            ResetAllItemsAccessInternal(itemDom, responseDom);
        }

        /// <summary>
        /// Gives the item the permission of the given name, which Allowed_Permission must list for
        /// its ItemType; the caller needs can_change_access. When the item already has that
        /// permission nothing is written. Otherwise the item is updated, and a private former
        /// permission is deleted. The item element's permission_id is set in both cases.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
        [Obsolete(@"Obsolete since 9.3 SP6. Do not use in core.")]
        public void SetNamedPermission(ref XmlElement item, string permissionName)
        {
            string itemId = CCO.XML.GetNotEmptyId(item);
            ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(item);
            string itemTypeName = itemTypeInfo.Name;
            string itemTypeId = itemTypeInfo.Id;
            string itemTableName = InnDatabase.GetTableName(itemTypeInfo.Instance_data);

            var dummyDom = CreateXMLDocument();
            CheckPermissions(itemTypeInfo, new[] { itemId }, PermissionType.can_change_access);

            // get permission id for the item type
            InnovatorDatabase innDB = InnDatabase;
            string permissionTableName = InnDatabase.GetTableName("Permission");
            string qry = " SELECT pt.id id" + " FROM " + InnDatabase.GetTableName("Allowed_Permission") + " apt, " + permissionTableName + " pt" + " WHERE apt.source_id=@id AND apt.related_id=pt.id" + "    AND pt.name=@name";
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, itemTypeId);
            parameters.Add("@name", InnovatorDataType.string_, permissionName);
            InnovatorDataSet rs = innDB.ExecuteSelectCommand(qry, parameters);
            if (rs.Eof)
            {
                CCO.Utilities.RollbackTransactionsAndThrowException("Permission \"" + permissionName + "\" is not allowed for " + itemTypeName);
                return;
            }

            string allowedPermissionId = Conversions.ToString(rs["id"]);

            // get permission id for the item
            qry = "SELECT it.permission_id permission_id, " + InnDatabase.sqlNull() + @"(pt.is_private,'0') is_private 
 FROM " + itemTableName + @" it, 
 " + permissionTableName + @" pt 
 WHERE it.id=@id AND it.permission_id=pt.id";
            parameters.Clear();
            parameters.Add("@id", InnovatorDataType.item_, itemId);
            rs = innDB.ExecuteSelectCommand(qry, parameters);
            // Read from the first row; is_private is compared with "1" as text.
            bool isPrivatePermission = Operators.CompareString("1", Conversions.ToString(rs["is_private"]), false) == 0;
            string itemPermissionId = Conversions.ToString(rs["permission_id"]);

            // set permission id for the item if it's different
            if (Operators.CompareString(itemPermissionId, allowedPermissionId, false) != 0)
            {
                parameters.Clear();
                qry = "UPDATE " + itemTableName + " SET [permission_id]=@permission_id WHERE [id]=@id";
                parameters.Add("@permission_id", InnovatorDataType.item_, allowedPermissionId);
                parameters.Add("@id", InnovatorDataType.item_, itemId);
                innDB.ExecuteSQL(qry, parameters);
                if (isPrivatePermission)
                {
                    CCO.DeleteItem.DeleteItem("Permission", new string[] { itemPermissionId });
                }
            }

            XML.SetItemProperty(item, "permission_id", allowedPermissionId);
        }

        [Obsolete(@"Obsolete starting from 9.3 SP5. Use DebugLogUserInfo instead.")]
        public void debuglog_user_info()
        {
            DebugLogUserInfo();
        }

        #endregion
        #region Legacy Wrappers

        [Obsolete(@"Obsolete starting from 9.3 SP5. Use ErrorIfNotSuperUser instead.")]
        public void error_if_not_superuser(string operation)
        {
            ErrorIfNotSuperUser(operation);
        }

        /// <summary>
        /// Delegates to SecurityPermissions.ThrowErrorIfNotSuperUser and passes adminOk through. It
        /// returns true whenever that call returns, so a refusal can only show as an exception.
        /// </summary>
        [Obsolete(@"Obsolete starting from 9.3")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "outdom")]
        public bool set_error_if_not_superuser(XmlDocument outdom, string operation, bool adminOk)
        {
            ISecurityPermissions permissionHelper = new SecurityPermissions();
            permissionHelper.ThrowErrorIfNotSuperUser(CCO.ErrorLookup, operation, adminOk);
            return true;
        }

        /// <summary>
        /// Returns the login name and logon_enabled, with "0" when that is null, for the User row
        /// found by login name. It throws ItemNotFoundException when there is no such row.
        /// </summary>
        [Obsolete(@"Obsolete starting from 9.4")]
        public string[] GetLoginInfoByUserLoginName(string loginName)
        {
            string qry = "SELECT login_name, logon_enabled " + @"
FROM   " + InnDatabase.GetTableName("USER") + @" 
WHERE  login_name = @login_name ";
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@login_name", InnovatorDataType.string_, loginName);
            InnovatorDataSet rs = InnDatabase.ExecuteSelectCommand(qry, parameters);
            if (rs.Eof)
            {
                throw ItemNotFoundException.Create(CCO.ErrorLookup, new FailedItemDetails("User", CriteriaType.Name, loginName));
            }

            return new[] { Conversions.ToString(rs["login_name"]), Conversions.ToString(rs["logon_enabled", "0"]) };
        }

        #endregion
        #region PermissionUtils

        /// <summary>
        /// Overload for checks that are not relationship adds; it passes no source information.
        /// </summary>
        internal void CheckPermissions(ItemTypeInfo itemType, string[] idList, PermissionType permissionType)
        {
            CheckPermissions(itemType, idList, permissionType, null);
        }

        /// <summary>
        /// Carries the source item id and source ItemType id needed when adding a relationship
        /// whose access follows its source item.
        /// </summary>
        internal class PermissionsInfo2AddRelationship
        {
            internal string SourceId;
            internal string SourceTypeId;

            internal PermissionsInfo2AddRelationship(string sourceId, string sourceTypeId)
            {
                SourceId = sourceId;
                SourceTypeId = sourceTypeId;
            }
        }

        /// <summary>
        /// Throws InsufficientPermissionsException unless the current user holds permissionType on
        /// every id, and the super user passes at once. can_get on File items has its own rule. All
        /// other cases go through GetPermissionsEx, where any id with level 0, or an empty result,
        /// is a denial that lists the refused ids.
        /// </summary>
        internal void CheckPermissions(ItemTypeInfo itemTypeInfo, string[] idList, PermissionType permissionType, PermissionsInfo2AddRelationship addRelshipPermInfo)
        {
            var identityList = Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList;

            // always give SUPER_USER root permissions
            if (IdentityListHasId(identityList, new[] { SysIdentities.Super_User }))
                return;

            List<string> permissionDeniedForIds = null;
            if (string.Equals(itemTypeInfo.Name, "File", StringComparison.Ordinal) && permissionType == PermissionType.can_get)
            {
                //allow access to files on FileAdministrators behalf
                if (IdentityListHasId(identityList, new[] { SysIdentities.File_Administrators }))
                    return;

                //check is there containers available to this user.
                XmlDocument tmpDom = XML.CreateNewXMLDocument();
                // A File is readable when at least one container holding it, reached through
                // FileContainerLocator, grants can_discover at level 1 or more. The item query
                // runs over the requested ids with that where clause.
                XmlElement itemElm = tmpDom.CreateElement("Item");
                itemElm.SetAttribute("type", itemTypeInfo.Name);
                itemElm.SetAttribute("idlist", string.Join(",", idList));
                itemElm.SetAttribute("select", "id");
                itemElm.SetAttribute("where", @"[FILE].id IN (SELECT DISTINCT filerecord.ID 
 FROM   innovator.[FILE] AS filerecord 
        INNER JOIN innovator.[FileContainerLocator] locator 
                ON filerecord.id = locator.file_id 
        LEFT OUTER JOIN innovator.[FileContainerItems] container 
                          ON locator.container_type_id = container.itemtype AND locator.container_id = container.id 
 WHERE  (SELECT p 
         FROM   innovator.[GetDiscoverPermissions]('can_discover', container.permission_id, container.created_by_id, container.managed_by_id, container.owned_by_id, container.team_id, @$t_iden_list_2, @$t_ip_addr_3, @$t_cur_user_id_4, @$Crtr, @$Mngr, @$Ownr)) 
         >= 1 )");
                var whereCriteria = CCO.GetItem.GetSelectSql(itemTypeInfo, itemElm, false, true);
                var sqlSelect = whereCriteria.FromTables.ToString();
                var parameters = whereCriteria.DbCommandParameters;
                var innovatorDb = CCO.DB.InnDatabase;
                var rs = innovatorDb.ExecuteSelectCommand(sqlSelect, parameters);

                // No readable rows at all refuses every requested id.
                if (rs.Eof)
                {
                    throw InsufficientPermissionsException.Create(CCO.ErrorLookup, new FailedPermissionDetails(permissionType, itemTypeInfo.Name, string.Join(",", idList)));
                }

                // When some ids come back and others do not, only the missing ones are named in
                // the error. A list made only of empty ids skips this comparison. Example: ids A,
                // B, C with rows for A and C refuse B.
                if ((idList.Length != rs.RowsNumber) && !idList.All(string.IsNullOrEmpty))
                {
                    permissionDeniedForIds = new List<string>(idList);
                    while (!rs.Eof)
                    {
                        var itemId = (string)rs["id"];
                        permissionDeniedForIds.Remove(itemId);
                        rs.MoveNext();
                    }
                    throw InsufficientPermissionsException.Create(CCO.ErrorLookup, new FailedPermissionDetails(permissionType, itemTypeInfo.Name, string.Join(",", permissionDeniedForIds)));
                }

                return;
            }

            Dictionary<string, int> permissionResults = GetPermissionsEx(itemTypeInfo, idList, identityList, permissionType, addRelshipPermInfo,
                CCO.DB.InnDatabase, CCO.Cache,
                CCO.Variables, CCO.ErrorLookup, CCO.GetItem);
            // Ids with level 0 are refused. An empty dictionary, which GetPermissionsEx returns
            // when the row count does not match, refuses with an empty id list.
            permissionDeniedForIds = permissionResults.Where(permission => permission.Value == 0).Select(permission => permission.Key).ToList();

            if ((permissionResults.Count == 0) || (permissionDeniedForIds.Count > 0))
            {
                throw InsufficientPermissionsException.Create(CCO.ErrorLookup, new FailedPermissionDetails(permissionType, itemTypeInfo.Name, string.Join(",", permissionDeniedForIds)));
            }
        }

        /// <summary>
        /// Returns a map from item id to the permission level computed by the database
        /// GetPermissions function for the given identities. A null idList is treated as a single
        /// empty id.
        /// </summary>
        private static Dictionary<string, int> GetPermissionsEx(ItemTypeInfo itemTypeInfo, string[] idList,
            List<string> identityList, PermissionType permissionType, PermissionsInfo2AddRelationship addRelshipPermInfo,
            IInnovatorDatabase innovatorDatabase, ICache cache, IVariables variables, IErrorLookup errorLookup, IGetItemProxy getItem)
        {
            if (idList == null)
            {
                idList = new[] { string.Empty };
            }
            var retVal = new Dictionary<string, int>();
            // in RelationshipAndUseSrcAccess case we change parameters for SQL query: needed permisionType, item id
            if (itemTypeInfo.IsRelationshipAndUseSrcAccess)
            {
                // Relationships that use source access are judged by update rights. Delete becomes
                // can_update on the relationship row, whose permission_id UpdateRelationshipsPerms
                // sets from the source. Add becomes can_update on the source item itself, which
                // addRelshipPermInfo must identify.
                if (permissionType == PermissionType.can_delete)
                {
                    permissionType = PermissionType.can_update;
                }
                else if (permissionType == PermissionType.can_add)
                {
                    permissionType = PermissionType.can_update;
                    if (addRelshipPermInfo == null || string.IsNullOrEmpty(addRelshipPermInfo.SourceId))
                    {
                        throw new ArgumentException("addRelshipPermInfo is not specified or its sourceID is empty");
                    }

                    var sourceItemTypeId = addRelshipPermInfo.SourceTypeId;
                    if (string.IsNullOrEmpty(sourceItemTypeId))
                    {
                        throw new ArgumentException("addRelshipPermInfo has empty sourceTypeID4ForAllRelationshipType, but item is 'for_all' relationship");
                    }

                    itemTypeInfo = cache.GetItemTypeFromCache(CriteriaType.ItemTypeId, sourceItemTypeId);
                    idList = new[] { addRelshipPermInfo.SourceId };
                }
            }

            int permissionLevel = -1;
            var dbParams = new InnovatorDBCommandParameterCollection();
            var identityListParamName = innovatorDatabase.GetUniqueParameterName("can_add", "related_id", dbParams);
            dbParams.Add(identityListParamName, InnovatorDataType.text_).Value = string.Join(",", identityList);
            // can_add is decided for each id by HasCanAdd on a minimal Item element of this type,
            // giving 1 or 0. A duplicate id makes Dictionary.Add throw ArgumentException.
            if (permissionType == PermissionType.can_add)
            {
                foreach (var id in idList)
                {
                    var fakeItem = XML.CreateNewXMLDocument();
                    fakeItem.LoadXml("<Item type='" + itemTypeInfo.Name + "'/>");
                    fakeItem.DocumentElement.SetAttribute("id", id);
                    bool result = itemTypeInfo.HasCanAdd(errorLookup, getItem, fakeItem.DocumentElement, false);
                    retVal.Add(id, result ? 1 : 0);
                }
                return retVal;
            }

            var criteria = new ItemCriteria(errorLookup, "[ID]", idList);
            dbParams.Add(criteria);
            // The table is aliased t$ so that managed_by_id and owned_by_id are qualified.
            // GetUniqueParameterName checks the names already in dbParams, which keeps the added
            // parameters from clashing with those the criteria bound.
            var query = @"SELECT {0}({1},permission_id,created_by_id,t$.managed_by_id,t$.owned_by_id,team_id,{2},{3},{4},{6},{7},{8}) c FROM {5} t$ WHERE " + criteria.SqlClause;
            var permissionTypeValueParamName = innovatorDatabase.GetUniqueParameterName("tmp", "permission_type", dbParams);
            dbParams.Add(permissionTypeValueParamName, InnovatorDataType.string_, permissionType.ToString());
            var ipAddressValueParamName = innovatorDatabase.GetUniqueParameterName("tmp", "ip_address", dbParams);
            dbParams.Add(ipAddressValueParamName, InnovatorDataType.string_, variables.GetUserIPAddr());
            var currentUserIdValueParamName = innovatorDatabase.GetUniqueParameterName("tmp", "current_user_id", dbParams);
            dbParams.Add(currentUserIdValueParamName, InnovatorDataType.item_, variables.GetUserID());
            var itemTableAlias = innovatorDatabase.GetTableName(itemTypeInfo);
            query = string.Format(CultureInfo.InvariantCulture, query, 
                "DISTINCT [ID], [innovator].[GetPermissions]", // 0
                permissionTypeValueParamName, // 1
                identityListParamName, // 2
                ipAddressValueParamName, // 3
                currentUserIdValueParamName, // 4
                itemTableAlias, // 5
                CreatorDbParamNm, // 6
                ManagerDbParamNm, // 7
                OwnerDbParamNm // 8
                );
            AddCreatorManagerOwnerIdsIfNeed(dbParams);
            var permissionResult = innovatorDatabase.ExecuteSelectCommand(query, dbParams);
            // Results are used only when exactly one row comes back per requested id; otherwise
            // the map stays empty. permissionLevel keeps the lowest level seen. Example: rows (A,
            // 1) and (B, 0) give {A: 1, B: 0} and a lowest level of 0. Duplicate ids in idList
            // produce fewer distinct rows and therefore an empty map.
            if (!permissionResult.Eof && (permissionResult.RowsNumber == idList.Length))
            {
                while (!permissionResult.Eof)
                {
                    if ((permissionLevel > Conversions.ToInteger(permissionResult[1])) || (permissionLevel == -1))
                    {
                        permissionLevel = Conversions.ToInteger(permissionResult[1]);
                    }
                    retVal.Add(Conversions.ToString(permissionResult[0]), Conversions.ToInteger(permissionResult[1]));
                    permissionResult.MoveNext();
                }
            }
            // Administrators may update private Permission items without a granted level. When the
            // lowest level is below 1, including -1 for no usable rows, and every requested id is
            // a private Permission, all ids are set to level 1 instead.
            if (permissionType == PermissionType.can_update && string.Equals(itemTypeInfo.Name, "Permission", StringComparison.Ordinal))
            {
                if (UserHasAdminIdentityInternal() && (permissionLevel < 1))
                {
                    dbParams.Clear();
                    dbParams.Add(criteria);
                    dbParams.Add("@is_private", InnovatorDataType.boolean_, "1");
                    query = "SELECT DISTINCT [ID] FROM " + itemTableAlias + " WHERE [is_private] = @is_private and "
                        + criteria.SqlClause;
                    permissionResult = innovatorDatabase.ExecuteSelectCommand(query, dbParams);
                    if (!permissionResult.Eof && (permissionResult.RowsNumber == idList.Length))
                    {
                        retVal.Clear();
                        while (!permissionResult.Eof)
                        {
                            retVal.Add(Conversions.ToString(permissionResult[0]), 1);
                            permissionResult.MoveNext();
                        }
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Single-id wrapper: a null id becomes the empty string, and the result is whether that
        /// id's level is above zero.
        /// </summary>
        private bool GetPermissionsEx(ItemTypeInfo itemType, string itemId, List<string> identityList, PermissionType permissionType, PermissionsInfo2AddRelationship addRelshipPermInfo)
        {
            if (itemId == null)
            {
                itemId = "";
            }

            Dictionary<string, int> permissionResults = GetPermissionsEx(itemType, new[] { itemId }, identityList, permissionType, addRelshipPermInfo, CCO.DB.InnDatabase, 
                CCO.Cache, CCO.Variables, CCO.ErrorLookup, CCO.GetItem);
            return permissionResults[itemId] > 0;
        }

        #endregion
    }
}
