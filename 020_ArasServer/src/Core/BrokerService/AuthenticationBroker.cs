/*
 * Issues and checks encrypted file download tokens through web methods. Each AuthenticationBroker
 * method builds an implementation for a database name and delegates to it. It turns validation
 * exceptions into SoapExceptions carrying their message, and any other exception into one with a
 * general message, all with the same fault code. The implementation joins time, file id, user id,
 * password and user name with apostrophes, encrypts the text with SymmetricAlgorithms and
 * URL-token encodes it; decoding reverses these steps. Validation compares the file id, checks the
 * token's age and checks File get permission while a system identity is granted. Promotion also
 * authenticates a user who must belong to the authenticators identity, then reissues the token
 * with a new time.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Web.Script.Services;
using System.Xml;
using System.Web.Services.Protocols;
using Aras.Common;
using Aras.Server.Security;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core.BrokerService
{
    /// <summary>
    /// Support access sequre file from element Message (msg) to FileService.
    /// </summary>
    [WebService]
    [ScriptService]
    public class AuthenticationBroker : WebService
    {
        /// <summary>
        /// Every SoapException raised by this service uses this fault code.
        /// </summary>
        private static XmlQualifiedName GetCodeForException()
        {
            return new XmlQualifiedName("AuthenticationBrokerValidation");
        }

        /// <summary>
        /// Unexpected exceptions get this fixed message instead of their own; the original stays
        /// attached as the inner exception.
        /// </summary>
        private static string GetGeneralExceptionMessage()
        {
            return "Unknown exception on " + typeof(AuthenticationBroker).Name;
        }

        /// <summary>
        /// Support access sequre file from Message.msg to FileService.
        /// </summary>
        /// <param name="param">File download parameters.</param>
        /// <returns>Download token.</returns>
        [WebMethod(EnableSession = true)]
        [ScriptMethod]
        public string GetFileDownloadToken(FileDownloadParameters param)
        {
            // The database name comes from the session, or is the literal "dbname" when there is
            // no session or value. Disposing the implementation disposes the call context it
            // created.
            using (AuthenticationBrokerImplementation impl = new AuthenticationBrokerImplementation(AuthenticationBrokerImplementation.GetContextParam("dbName")))
            {
                try
                {
                    return impl.GetFileDownloadToken(param);
                }
                catch (AuthenticationBrokerValidationException ex)
                {
                    // Validation exceptions are caught before the general handler, so their own
                    // message reaches the caller.
                    throw new SoapException(ex.Message, AuthenticationBroker.GetCodeForException(), ex);
                }
                catch (Exception ex)
                {
                    throw new SoapException(GetGeneralExceptionMessage(), AuthenticationBroker.GetCodeForException(), ex);
                }
            }
        }

        /// <summary>
        /// Validate the token is valid and equals to the parameter param.
        /// </summary>
        /// <param name="token">Security token.</param>
        /// <param name="param">Show that value the same as fileId in the token.</param>
        [ScriptMethod]
        [WebMethod(EnableSession = true)]
        public void ValidateFileDownloadToken(string token, FileDownloadParameters param)
        {
            // A null parameter is rejected here because the database name is read from it on the
            // next line.
            if (param == null)
            {
                throw new SoapException("Parameters list is empty", AuthenticationBroker.GetCodeForException());
            }
            // Unlike GetFileDownloadToken, the database name comes from the caller's parameters
            // rather than the session.
            using (AuthenticationBrokerImplementation impl = new AuthenticationBrokerImplementation(param.dbName))
            {
                try
                {
                    impl.ValidateFileDownloadToken(token, param);
                }
                catch (AuthenticationBrokerValidationException ex)
                {
                    throw new SoapException(ex.Message, AuthenticationBroker.GetCodeForException(), ex);
                }
                catch (Exception ex)
                {
                    throw new SoapException(GetGeneralExceptionMessage(), AuthenticationBroker.GetCodeForException(), ex);
                }
            }
        }

        /// <summary>
        /// The same as ValidateFileDownloadToken but also check user and password and return user token
        /// </summary>
        /// <param name="token">Security token.</param>
        /// <param name="param">Show that value the same as fileId in the token.</param>
        /// <param name="userName">Login for user to verify.</param>
        /// <param name="userPassword">Password to verify.</param>
        /// <returns>User token must be used to validate permissions when file is downloaded.</returns>
        [ScriptMethod]
        [WebMethod(EnableSession = true)]
        public string ValidateFileDownloadTokenAndPromote(string token, FileDownloadParameters param, string userName, string userPassword)
        {
            if (param == null)
            {
                throw new SoapException("Parameters list is empty", AuthenticationBroker.GetCodeForException());
            }
            using (AuthenticationBrokerImplementation impl = new AuthenticationBrokerImplementation(param.dbName))
            {
                try
                {
                    return impl.ValidateFileDownloadTokenAndPromote(token, param, userName, userPassword);
                }
                catch (AuthenticationBrokerValidationException ex)
                {
                    throw new SoapException(ex.Message, AuthenticationBroker.GetCodeForException(), ex);
                }
                catch (Exception ex)
                {
                    throw new SoapException(GetGeneralExceptionMessage(), AuthenticationBroker.GetCodeForException(), ex);
                }
            }
        }

        /// <summary>
        /// Support access sequre file from Message.msg to FileService.
        /// </summary>
        /// <param name="parameters">File download parameters.</param>
        /// <returns>Download tokens.</returns>
        [WebMethod(EnableSession = true)]
        [ScriptMethod]
        public string[] GetFilesDownloadTokens(FileDownloadParameters[] parameters)
        {
            // Null or empty input is rejected. The first entry's database name is used, and the
            // implementation rejects lists that name more than one database.
            if (parameters == null || parameters.Length == 0)
            {
                throw new SoapException("Parameters list is empty", AuthenticationBroker.GetCodeForException());
            }
            using (AuthenticationBrokerImplementation impl = new AuthenticationBrokerImplementation(parameters[0].dbName))
            {
                try
                {
                    return impl.GetFilesDownloadTokens(parameters);
                }
                catch (AuthenticationBrokerValidationException ex)
                {
                    throw new SoapException(ex.Message, AuthenticationBroker.GetCodeForException(), ex);
                }
                catch (Exception ex)
                {
                    throw new SoapException(GetGeneralExceptionMessage(), AuthenticationBroker.GetCodeForException(), ex);
                }
            }
        }
    }

    /// <summary>
    /// Support access sequre file from Message.msg to FileService.
    /// </summary>
    internal class AuthenticationBrokerImplementation : IDisposable
    {
        /// <summary>
        /// Builds its own call context from the current HTTP context and initializes it for dbName;
        /// a blank name throws ArgumentNullException. Marking the context as temporary makes
        /// Dispose release it and makes ValidatePermissions initialize permissions for the user.
        /// </summary>
        internal AuthenticationBrokerImplementation(string dbName)
        {
            _callContext = new CallContext(System.Web.HttpContext.Current);

            if (string.IsNullOrWhiteSpace(dbName))
                throw new ArgumentNullException("dbName");

            _callContext.DB.InitGlobalDBVariables(dbName);

            _isTempContextUsed = true;
        }

        /// <summary>
        /// A context supplied by the caller is not owned: the temporary flag stays false, so
        /// Dispose leaves it alone and permission initialization is skipped.
        /// </summary>
        internal AuthenticationBrokerImplementation(CallContext callContext)
        {
            if (callContext == null)   throw new ArgumentNullException("callContext");
            _callContext = callContext;
        }

        #region IDisposable members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only a context created by this instance is disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing && _isTempContextUsed)
            {
                _callContext.Dispose();
            }
        }

        #endregion

        #region True logic methods
        /// <summary>
        /// The session user's get permission on the file is checked before a token is minted, so a
        /// failed check yields an exception rather than a token.
        /// </summary>
        internal string GetFileDownloadToken(FileDownloadParameters param)
        {
            string fileId = param.fileId;

            ValidatePermissions(new string[] { fileId }, GetContextParam("userId"));

            return Encode(fileId);
        }

        /// <summary>
        /// Steps run in a fixed order: decrypt the token, compare file ids case-sensitively, check
        /// the token's age, and then check permission for the user id stored in the token rather
        /// than the session user.
        /// </summary>
        internal void ValidateFileDownloadToken(string token, FileDownloadParameters param)
        {
            string fileId = param.fileId;

            //File id from parameter and token must be the same
            string[] tokenParts = this.Decode(token);

            // If the decrypted text has no apostrophe it splits into one part, so this index
            // throws IndexOutOfRangeException, which the service reports with the general message.
            string tokenFileId = tokenParts[FileIdIndex];
            if (!tokenFileId.Equals(fileId))
            {
                throw new IncorrectFileIdException();
            }

            //Unfortunately DateTimeFormatInfo.MonthDayPattern() does not have up-level time format
            //if client and server computer have different culture then Convert.ToDateTime may raise exception
            //Easiest way for unification datetime conversion is using CultureInfo.InvariantCulture
            CheckThatTokenNotExpired(_dateTimeProvider, tokenParts);

            //permission check
            ValidatePermissions(new string[] { fileId }, tokenParts[UserIdIndex]);
        }

        /// <summary>
        /// Age is the provider's current time minus the token time, in seconds; above
        /// DefaultTokenTimeout it throws. Example: a token stamped 10:00:00 checked at 10:01:41 is
        /// 101 seconds old and fails, while at 10:01:40 it is exactly 100 and passes. Parsing uses
        /// the invariant culture to match the format Encode writes.
        /// </summary>
        internal static void CheckThatTokenNotExpired(IDateTimeProvider dateTimeProvider, string[] tokenParts)
        {
            DateTime tokenTime = Convert.ToDateTime(tokenParts[DateTimeIndex], System.Globalization.CultureInfo.InvariantCulture);
            if ((dateTimeProvider.Now - tokenTime).TotalSeconds > DefaultTokenTimeout)
            {
                throw new TokenTimeoutException();
            }
        }

        /// <summary>
        /// A single permission check covers all file ids for the session user. Tokens are returned
        /// in the same order as the input.
        /// </summary>
        internal string[] GetFilesDownloadTokens(FileDownloadParameters[] fileDownloadParams)
        {
            if (fileDownloadParams.Select(fdp => fdp.dbName).Distinct().Count() > 1)
                throw new System.Data.DataException("Only single database is supported in this method");

            // NOTE: due to the way this function is used, file ids permission check is required only
            // use user id from context due to requests made from a formfield (f.e. in FileSelect)
            ValidatePermissions(fileDownloadParams.Select(param => param.fileId), GetContextParam("userId"));

            string[] tokens = new string[fileDownloadParams.Length];
            for (int i = 0; i <= fileDownloadParams.Length - 1; i++)
            {
                tokens[i] = Encode(fileDownloadParams[i].fileId);
            }
            return tokens;
        }

        /// <summary>
        /// The token is validated before the credentials are checked, and only then is a user token
        /// built from the old token's fields.
        /// </summary>
        internal string ValidateFileDownloadTokenAndPromote(string token, FileDownloadParameters param, string userName, string password)
        {
            ValidateFileDownloadToken(token, param);

            this.AuthenticateUser(_callContext.Variables, userName, password);

            return GetUserToken(token);
        }

        /// <summary>
        /// URL-token decodes the text, decrypts it and splits it on apostrophes. Cryptographic and
        /// format errors become WrongTokenFormatException, carrying the original message and the
        /// original's inner exception.
        /// </summary>
        internal static string[] Decode(Aras.Common.IStorage context, string token)
        {
            //simple stupid error handling
            string[] parts = null;
            try
            {
                byte[] decoded = HttpServerUtility.UrlTokenDecode(token);
                string descryptedString = Aras.Common.Cryptography.SymmetricAlgorithms.DecryptBytes(context, decoded);
                parts = descryptedString.Split('\'');
            }
            catch (System.Security.Cryptography.CryptographicException ex)
            {
                throw new WrongTokenFormatException(ex.Message, ex.InnerException);
            }
            catch (FormatException ex)
            {
                throw new WrongTokenFormatException(ex.Message, ex.InnerException);
            }
            return parts;
        }

        internal string[] Decode(string token)
        {
            // The storage derived from the call context is where the synchronizer keeps the shared
            // key.
            var context = Aras.Common.DistributedSynchronizerHelper.GetStorage(_callContext);
            return Decode(context, token);
        }

        /// <summary>
        /// Fields are written in the order the index constants expect. The time uses a 12-hour
        /// clock with AM/PM in the invariant culture. User values come from the session, or are the
        /// literal placeholders when the session lacks them.
        /// </summary>
        internal static string Encode(Aras.Common.IStorage context, string fileId)
        {
            //Unfortunately DateTimeFormatInfo.MonthDayPattern() does not have up-level time format
            //if client and server computer have different culture then Convert.ToDateTime may raise exception
            //Easiest way for unification datetime conversion is using CultureInfo.InvariantCulture
            string foldRightNow = DateTime.Now.ToString("MM.dd.yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture);
            // Decode splits on apostrophes, so an apostrophe inside any field would shift the
            // later indices.
            string esTempstring = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}'{1}'{2}'{3}'{4}", foldRightNow, fileId, GetContextParam("userId"), GetContextParam("password"), GetContextParam("user"));
            return HttpServerUtility.UrlTokenEncode(Aras.Common.Cryptography.SymmetricAlgorithms.EncryptString(context, esTempstring));
        }

        internal string Encode(string fileId)
        {
            var context = Aras.Common.DistributedSynchronizerHelper.GetStorage(_callContext);
            return Encode(context, fileId);
        }

        /// <summary>
        /// Runs a File get-permission check with a system identity granted for the duration of the
        /// check. If the session has no user id, the context user is set to userId and cleared
        /// afterwards. The identity is revoked in the outer finally only when granting reported
        /// success.
        /// </summary>
        private void ValidatePermissions(IEnumerable<string> fileIds, string userId)
        {
            //Create secure message reader identity
            Identity sysIdentity = null;
            bool identityGranted = false;

            try
            {
                bool changeUserId = false;
                // GetContextParam returns the literal "userId" when the session holds no user id,
                // so this comparison detects that case.
                if (string.Equals(AuthenticationBrokerImplementation.GetContextParam("userId"), "userId"))
                {
                    _callContext.Variables.SetUserId(userId);
                    changeUserId = true;
                }

                if (_isTempContextUsed)
                {
                    // Only a context this instance created needs permissions initialized for the
                    // user.
                    Aras.Server.Security.Permissions.Initialize(_callContext, _callContext.DB.InnDatabase, userId);
                }

                sysIdentity = Identity.GetByName("SecureMessageReaderWriter", _callContext);
                identityGranted = Aras.Server.Security.Permissions.GrantIdentity(sysIdentity);

                try
                {
                    ItemTypeInfo typeInfo = _callContext.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, "File");

                    // Every file id is checked in one call against the File item type taken from
                    // the cache.
                    _callContext.Permissions.CheckPermissions(typeInfo, fileIds.ToArray(), PermissionType.can_get);
                }
                finally
                {
                    if (changeUserId)
                    {
                        _callContext.Variables.SetUserId(null);
                    }
                }
            }
            finally
            {
                if (identityGranted)   Aras.Server.Security.Permissions.RevokeIdentity(sysIdentity);
            }

        }

        /// <summary>
        /// Reads the named value from the session. When there is no session or no value, it returns
        /// a placeholder literal: "userId", "user", "dbname" or "password". Any other name returns
        /// null.
        /// </summary>
        internal static string GetContextParam(string paramName)
        {
            string returnValue = null;
            System.Web.SessionState.HttpSessionState sessionState = (System.Web.HttpContext.Current == null ? null : System.Web.HttpContext.Current.Session);
            switch (paramName)
            {
                case "userId":
                    returnValue = Conversions.ToString(sessionState == null || sessionState["ArasUSERID"] == null ? "userId" : sessionState["ArasUSERID"]);
                    break;
                case "user":
                    returnValue = Conversions.ToString(sessionState == null || sessionState["ArasUSER"] == null ? "user" : sessionState["ArasUSER"]);
                    break;
                case "dbName":
                    returnValue = Conversions.ToString(sessionState == null || sessionState["DatabaseName"] == null ? "dbname" : sessionState["DatabaseName"]);
                    break;
                case "password":
                    returnValue = Conversions.ToString(sessionState == null || sessionState["arasPWD"] == null ? "password" : sessionState["arasPWD"]);
                    break;
                default:
                    break;
            }
            return returnValue;
        }

        /// <summary>
        /// Looks up the user by name and password; an empty result (Eof) throws
        /// PermissionsException. Otherwise the found user's id must pass the authenticators
        /// membership check.
        /// </summary>
        private void AuthenticateUser(IVariables variables, string userName, string password)
        {
            IInnovatorDataSet ds = variables.GetUserInfo(userName, password, _callContext.DB.GetDatabase());
            if (ds.Eof) throw new PermissionsException();

            IsMemberOf(_callContext.DB.InnDatabase, Conversions.ToString(ds["id"]));
        }

        /// <summary>
        /// Expands the user's alias identities into a full identity list and throws
        /// PermissionsException unless the list contains the authenticators system identity.
        /// </summary>
        private static void IsMemberOf(IInnovatorDatabase connection, string userId)
        {
            var identities = Aras.Server.Security.Permissions.GetIdentitiesCollection(connection,
                Aras.Server.Security.Permissions.GetAliasIdentitiesCollection(connection, userId).ToArray(), true).ToList();

            //authenticator check
            if (!Permissions.IdentityListHasId(identities, Aras.Server.Core.SysIdentities.Authenticators)) throw new PermissionsException();
        }

        /// <summary>
        /// Decrypts the original token and re-encrypts the same five fields with the current time
        /// in place of the old one, so the user token's age starts again.
        /// </summary>
        private string GetUserToken(string token)
        {
            //simple stupid error handling
            string[] parts = null;
            try
            {
                byte[] input = HttpServerUtility.UrlTokenDecode(token);
                string foycanesTc = Aras.Common.Cryptography.SymmetricAlgorithms.DecryptBytes(Aras.Common.DistributedSynchronizerHelper.GetStorage(_callContext), input);
                parts = foycanesTc.Split('\'');
            }
            catch (System.Security.Cryptography.CryptographicException ex)
            {
                throw new WrongTokenFormatException(ex.Message, ex.InnerException);
            }
            catch (FormatException ex)
            {
                throw new WrongTokenFormatException(ex.Message, ex.InnerException);
            }
            // Fields are written back in the same positions as Encode uses, so GetUserCredential
            // reads them with the same index constants.
            string part = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}'{1}'{2}'{3}'{4}", DateTime.Now.ToString("MM.dd.yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture), parts[FileIdIndex], parts[UserIdIndex], parts[PasswordIndex], parts[UserNameIndex]);
            return HttpServerUtility.UrlTokenEncode(Aras.Common.Cryptography.SymmetricAlgorithms.EncryptString(Aras.Common.DistributedSynchronizerHelper.GetStorage(_callContext), part));
        }

        /// <summary>
        /// Decodes a user token and rejects it when older than 86400 seconds (24 hours), measured
        /// with DateTime.Now rather than a provider. Returns user id, password and user name in
        /// that order.
        /// </summary>
        internal static string[] GetUserCredential(string userToken, Aras.Common.IStorage context)
        {
            //simple stupid error handling
            string[] parts = null;
            try
            {
                byte[] input = System.Web.HttpServerUtility.UrlTokenDecode(userToken);
                string descryptedString = Aras.Common.Cryptography.SymmetricAlgorithms.DecryptBytes(context, input);
                parts = descryptedString.Split('\'');
            }
            catch (System.Security.Cryptography.CryptographicException ex)
            {
                throw new WrongTokenFormatException(ex.Message, ex.InnerException);
            }
            catch (FormatException ex)
            {
                throw new WrongTokenFormatException(ex.Message, ex.InnerException);
            }
            DateTime tokenTime = Convert.ToDateTime(parts[DateTimeIndex], System.Globalization.CultureInfo.InvariantCulture);
            if ((DateTime.Now - tokenTime).TotalSeconds > 86400)
            {
                throw new TokenTimeoutException();
            }
            return new string[] { parts[UserIdIndex], parts[PasswordIndex], parts[UserNameIndex] };
        }

        #endregion

        #region Private members

        /// <summary>
        /// The default clock reads the local system time; CheckThatTokenNotExpired takes its clock
        /// as a parameter.
        /// </summary>
        private IDateTimeProvider _dateTimeProvider = new SystemDateTimeProvider();

        /// <summary>
        /// Age limit in seconds for file download tokens; the index constants give each field's
        /// position in the apostrophe-separated list.
        /// </summary>
        const int DefaultTokenTimeout = 100;
        const int DateTimeIndex = 0;
        const int FileIdIndex = 1;
        const int UserIdIndex = 2;
        const int PasswordIndex = 3;
        const int UserNameIndex = 4;
        /// <summary>
        /// True only when the dbName constructor created the call context.
        /// </summary>
        private readonly bool _isTempContextUsed;

        private readonly CallContext _callContext;

        #endregion
    }
}
