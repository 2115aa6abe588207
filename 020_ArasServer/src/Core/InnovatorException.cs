/*
 * Obsolete exception whose public fields hold the fault string, code, actor, detail and server
 * message XML. Its only constructor sets none of them.
 */
using System;

namespace Aras.Server.Core
{
    [Serializable()]
    [Obsolete("Use InnovatorServerException instead.")]
    public class InnovatorException : Exception
    {
        public string faultstring;
        public System.String faultcode;
        public System.String faultactor;
        public System.String detail;
        public System.String serverMessageXml;

        public InnovatorException()
        {

        }

    }
}
