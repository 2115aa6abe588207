using System;
using System.Collections.Generic;
using System.Net;
using Aras.Net;

namespace Aras.Utils
{
    /// <summary>
    /// Requests of the vault control: they carry the page's session cookies for that server and
    /// the headers and cookies the page set on the control.
    /// </summary>
    internal static class ClientRequest
    {
        internal static HttpWebRequest Create(Uri uri, List<IClientData> clientData, ICredentials credentials)
        {
            HttpWebRequest request = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(uri, CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(uri));
            request.Timeout = -1;
            if (credentials != null) request.Credentials = credentials;
            foreach (IClientData data in clientData)
            {
                HeaderClientData header = data as HeaderClientData;
                if (header != null)
                    request.Headers[header.Name] = header.Value;
                else
                    request.CookieContainer.Add(uri, ((CookieClientData)data).Cookie);
            }
            return request;
        }

        /// <summary>
        /// An error status becomes a WebException with the status description as its message.
        /// </summary>
        internal static WebResponse GetResponse(WebRequest request)
        {
            try
            {
                return request.GetResponse();
            }
            catch (WebException ex)
            {
                if (ex.Response == null) throw;
                throw new WebException(((HttpWebResponse)ex.Response).StatusDescription, ex);
            }
        }
    }
}
