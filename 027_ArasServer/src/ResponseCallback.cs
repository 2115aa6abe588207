/*
 * Delegates for handling an asynchronous response and for setting HTTP headers on a request.
 */
using System.Net;
using System.Web;
using Aras.Net;

namespace Aras.Server
{
   internal delegate void ResponseCallback(AsyncResponseState result);
   internal delegate void SetHttpHeadersCallback(HttpWebRequest request, object data);
}
