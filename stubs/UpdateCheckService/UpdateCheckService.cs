// Stand-in for the maker's update web service (updatecheck.asmx), with the one operation that part
// 028's UpdateCheckService proxy calls. The maker's service opens the request with its private key
// and signs its answer with it; this one has neither key. It takes a request in the form the
// Innovator server writes it (info, key and iv, each in base 64) and answers with the release
// notice of its data file (the ReleaseNotice setting), unsigned: a store of it is refused, as the
// client application and the server check the maker's signature.
using System;
using System.Configuration;
using System.IO;
using System.Web.Services;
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
            UpdateInfo answer = new UpdateInfo();
            answer.content = File.ReadAllText(Server.MapPath(ConfigurationManager.AppSettings["ReleaseNotice"]));
            answer.signature = "";
            return answer;
        }
    }
}
