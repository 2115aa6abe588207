namespace Aras.Server.Core
{
    /// <summary>
    /// Md5ReadEnabled runs a query as the secured database user, who may read the protected MD5
    /// columns.
    /// </summary>
    internal enum DbAccessSecurityLevel
    {
        Md5ReadEnabled = 1
    }
}
