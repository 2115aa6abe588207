/*
 * Groups four fields with no behaviour of its own. GetDownloadFilter passes a fresh, empty
 * instance to the decrypting stream.
 */
namespace Aras.Server.FileExchange.SelvaTia
{
    internal class ForwardingInfo
    {
        internal byte[] Iv;
        internal byte[] SymmetricKey;
        internal byte[] ForwardedSignature;
        internal KeyRef ForwardedByKeyRef;
    }
}
