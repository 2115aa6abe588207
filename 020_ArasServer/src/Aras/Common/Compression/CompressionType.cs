namespace Aras.Common.Compression
{
    /// <summary>
    /// Content encodings a request body may arrive in.
    /// </summary>
    internal enum CompressionType
    {
        none,
        gzip,
        deflate
    }
}
