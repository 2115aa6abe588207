/*
 * Builds the user name and password a login uses. Factory.CreateInfo keeps the given pair when no
 * token is supplied; otherwise it resolves the token through the broker, using the storage
 * obtained from the call context. Callers read credentials through the same UserName and
 * UserPassword properties on either path.
 */
using System;
using Aras.Common;
using Aras.Server.Core;
using System.Web;
using Aras.Server.Core.BrokerService;
namespace AuthInfo
{
    internal class BaseAuthenticateInfo
    {
        internal BaseAuthenticateInfo() { }

        protected string _userName;
        protected string _userPassword;

        internal BaseAuthenticateInfo(string userName, string userPassword)
        {
            _userName = userName;
            _userPassword = userPassword;
        }

        internal virtual string UserName
        {
            get
            {
                return _userName;
            }
        }

        internal virtual string UserPassword
        {
            get
            {
                return _userPassword;
            }
        }
    }


    internal class Factory
    {
        internal static BaseAuthenticateInfo CreateInfo(string userName, string userPassword, string userToken, CallContext cco)
        {
            BaseAuthenticateInfo result = null;
            // A null token and an empty token both take the plain path, which passes userName and
            // userPassword through unchanged, even when they are null.
            if (String.IsNullOrEmpty(userToken))
            {
                result = new BaseAuthenticateInfo(userName, userPassword);
            }
            else
            {
                result = new UserTokenAuthenticateInfo(userToken, cco);
            }

            return result;
        }
    }


    internal class UserTokenAuthenticateInfo : BaseAuthenticateInfo
    {

        internal UserTokenAuthenticateInfo(string userToken, CallContext cco)
        {
            string[] tokenInfo = null;
            try
            {
                tokenInfo = AuthenticationBrokerImplementation.GetUserCredential(userToken, DistributedSynchronizerHelper.GetStorage(cco));
            }
            catch (WrongTokenFormatException)
            {
                // A malformed token does not escape the constructor: the fields get an empty
                // password and the fixed name shown. tokenInfo stays null, so the block below is
                // skipped. Other exceptions propagate to the caller.
                this._userPassword = "";
                this._userName = "auth.token.invalid.user";
            }

            // If the broker returns null, both fields stay null.
            if (tokenInfo != null)
            {
                _userPassword = tokenInfo[1];
                _userName = tokenInfo[2];
            }
        }
    }
}
