using System;
using System.Net;
using System.Net.Sockets;

namespace Tests.Shared
{
    /// <summary>
    /// An HttpListener on a free port of this machine that answers every request with the given
    /// handler (the response is closed after it), for the jobs that fetch over HTTP.
    /// </summary>
    internal sealed class LocalServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();

        internal LocalServer(Action<HttpListenerContext> handler)
        {
            Port = FreePort();
            BaseUrl = "http://127.0.0.1:" + Port + "/";
            listener.Prefixes.Add(BaseUrl);
            listener.Start();
            listener.BeginGetContext(Answer, handler);
        }

        private void Answer(IAsyncResult result)
        {
            HttpListenerContext context;
            try
            {
                context = listener.EndGetContext(result);
            }
            catch (Exception e) when (e is HttpListenerException || e is ObjectDisposedException)
            {
                return;
            }
            listener.BeginGetContext(Answer, result.AsyncState);
            ((Action<HttpListenerContext>)result.AsyncState)(context);
            context.Response.Close();
        }

        internal string BaseUrl { get; private set; }

        internal int Port { get; private set; }

        /// <summary>A port of 127.0.0.1 that nothing listens on now.</summary>
        internal static int FreePort()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        public void Dispose()
        {
            listener.Close();
        }
    }
}
