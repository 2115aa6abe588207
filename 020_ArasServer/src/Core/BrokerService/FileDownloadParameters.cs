using System;

namespace Aras.Server.Core.BrokerService
{
    /// <summary>
    /// The file a download token is asked for, and the database it is in.
    /// </summary>
    [Serializable]
    public class FileDownloadParameters
    {
        public string fileId;

        public string dbName;
    }
}
