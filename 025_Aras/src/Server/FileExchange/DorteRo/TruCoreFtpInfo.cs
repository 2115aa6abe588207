/*
 * Gives read-only internal access to the credentials, host and upload and download directories of
 * a connection-info object from the service, forwarding each read to the wrapped object at call
 * time.
 */
using System;
using Aras.Webservices.TruCore;

namespace Aras.Server.FileExchange.DorteRo
{
    class TruCoreFtpInfo
    {
        
        private readonly FTPConnectionInfo _info;

        internal TruCoreFtpInfo(FTPConnectionInfo info)
        {
            _info = info;
        }

        internal String UserName
        {
            get { return _info.Username; }
        }

        internal String Password
        {
            get { return _info.Password; }
        }

        internal String Host
        {
            get { return _info.HostName; }
        }

        internal String UploadDirectory
        {
            get { return _info.UploadDirectory; }
        }

        internal String DownloadDirectory
        {
            get { return _info.DownloadDirectory; }
        }
    }
}
