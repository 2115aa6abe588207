/*
 * Adapts an ASP.NET HttpSessionState to the server's session interface by forwarding indexing,
 * abandonment, the session id and enumeration to it. ArasSessionId is kept as an ordinary session
 * entry under a fixed key, so it is read and written through the same indexer as any other value.
 */
using System.Collections;
using System.Web.SessionState;

#pragma warning disable 1591

namespace Aras.Server.Core
{
    internal class InnovatorSessionState : IInnovatorSession, IEnumerable
    {
        private const string ArasSessidStr = "arasSESSID";
        private readonly System.Web.SessionState.HttpSessionState _session;

        internal InnovatorSessionState(System.Web.SessionState.HttpSessionState session)
        {
            _session = session;
        }

        #region IInnovatorSession Members
        public void Abandon()
        {
            _session.Abandon();
        }

        #endregion

        #region IInnovatorSessionState Members

        public object this[string key]
        {
            get { return _session[key]; }
            set { _session[key] = value; }
        }

        internal HttpSessionState HttpSession
        {
            get
            {
                return _session;
            }
        }

        public string SessionID
        {
            get
            {
                return _session.SessionID;
            }
        }

        public string ArasSessionId
        {
            get
            {
                // Yields null when the entry is unset; the cast throws InvalidCastException if a
                // non-string was stored under this key.
                return (string) this[ArasSessidStr];
            }
            set
            {
                this[ArasSessidStr] = value;
            }
        }

        #endregion

        /// <summary>
        /// Enumerates what the wrapped session yields, which for HttpSessionState is its keys.
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            return _session.GetEnumerator();
        }
    }
}
