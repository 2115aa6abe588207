// Stand-in for the update web service (updatecheck.asmx), with the one operation that part 028's
// UpdateCheckService proxy calls. The server sends the request's info encrypted, with its key and
// iv encrypted to the public key of the real service, which opens them with its private key. That
// private key is not to be had, so this stand-in opens no request: it checks that info, key and iv
// are given in base 64 and refuses the request with a SOAP fault that says why.
using System;
using System.Web.Services;
using System.Web.Services.Protocols;
using Aras.Client.Service;

namespace UpdateCheckStub
{
    [WebService(Namespace = Ns)]
    [WebServiceBinding(Name = "UpdateCheckServiceSoap", Namespace = Ns)]
    public class UpdateCheckService : WebService
    {
        private const string Ns = "http://www.aras.com/Notifications";

        [WebMethod]
        public UpdateInfo SecureGetUpdateInfo(string info, string key, string iv)
        {
            foreach (string value in new[] { info, key, iv })
            {
                if (string.IsNullOrEmpty(value))
                    throw new ArgumentException("The request needs info, key and iv.");
                Convert.FromBase64String(value);
            }
            throw new SoapException("The request cannot be opened without the update service's private key, which this stand-in does not have.", SoapException.ServerFaultCode);
        }
    }
}
