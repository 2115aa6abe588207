// Stand-in for the outside conversion server's web service (ConversionService.asmx) that 020's
// InvokeStandardConverter calls through its proxy Aras.ConversionFramework.Proxy.ConversionService:
// SOAP 1.1 in namespace http://www.aras.com/Conversion, Convert(taskAML), with the headers DB,
// AUTHUSER and AUTHPASSWORD naming the server user to work as. It logs in to the server that the
// ServerUrl setting names and runs its one converter (TextToHtmlConverter) on the task.
using System;
using System.Collections.Specialized;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Web.Services;
using Aras.ConversionFramework.Converter;
using Aras.ConversionFramework.Models;
using Aras.IOM;

namespace ConversionServiceStub
{
    [WebService(Namespace = Ns)]
    [WebServiceBinding(Name = "ConversionServiceSoap", Namespace = Ns)]
    public class ConversionService : WebService
    {
        private const string Ns = "http://www.aras.com/Conversion";

        /// <summary>
        /// Converts the file of the task (a ConversionTask item) and returns the File items it
        /// added to the vault; a refused login or a failed conversion answers with a SOAP fault.
        /// </summary>
        [WebMethod]
        public FileConversionResult[] Convert(string taskAML)
        {
            NameValueCollection headers = Context.Request.Headers;
            HttpServerConnection connection = IomFactory.CreateHttpServerConnection(
                ConfigurationManager.AppSettings["ServerUrl"], headers["DB"], headers["AUTHUSER"], headers["AUTHPASSWORD"]);
            Item login = connection.Login();
            if (login.isError())
                throw new InvalidOperationException("The server refused the login: " + login.getErrorString());
            string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ConversionService", Guid.NewGuid().ToString("N"))).FullName;
            try
            {
                Item task = IomFactory.CreateInnovator(connection).newItem();
                task.loadAML(taskAML);
                using (var converter = new TextToHtmlConverter())
                    return converter.Convert(new ConversionContext(connection, new ConversionTask { Item = task }, folder)).ToArray();
            }
            finally
            {
                connection.Logout();
                Directory.Delete(folder, true);
            }
        }
    }
}
