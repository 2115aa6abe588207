/*
 * Two small holders of a named value to send with a request: one as a System.Net cookie, the other
 * as a header name and value. Both implement IClientData and expose only getters, so their values
 * are fixed at construction.
 */
using System;
using System.Net;

namespace Aras.Utils
{
    public class CookieClientData : IClientData
    {
        private Cookie cookie;
        private String name;

        public CookieClientData(String name, String value)
        {
            this.name = name;
            // The name is stored separately as well as inside the Cookie, so Name can be read
            // without going through the cookie.
            cookie = new Cookie(name, value);
        }

        public Cookie Cookie
        {
            get
            {
                return cookie;
            }
        }

        public String Name
        {
            get
            {
                return name;
            }
        }
    }

    public class HeaderClientData : IClientData
    {
        private String value;
        private String name;

        public HeaderClientData(String name, String value)
        {
            this.name = name;
            this.value = value;
        }

        public String Value
        {
            get
            {
                return value;
            }
        }

        public String Name
        {
            get
            {
                return name;
            }
        }
    }
}
