namespace Aras.Server.FileExchange.SelvaTia
{
    using System;

    /// <summary>
    /// Class Purpose: Basically a one item structure containing both
    /// the Key and Version
    /// </summary>
    internal class KeyRef
    {
        private readonly string _keyId;
        private readonly short _keyVersion;

        public KeyRef(string keyId, short keyVersion)
        {
            _keyId = keyId;
            _keyVersion = keyVersion;
        }

        public virtual bool Equals(string keyId, short keyVersion)
        {
            return (_keyVersion == keyVersion) && _keyId.Equals(keyId);
        }

        public override String ToString()
        {
            return "(" + _keyId + ", " + _keyVersion + ")";
        }
    }
}
