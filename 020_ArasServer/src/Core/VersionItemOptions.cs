/*
 * A plain holder of two bool fields and one nullable flag whose setter goes through the VB
 * conversion wrapper.
 */
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    internal class VersionItemOptions
    {
        #region Properties

        internal bool IgnorePermissions;
        internal bool AllowUpdateWithoutLock;

        private bool? _lockNewInstanceOnVersion;
        internal bool? LockNewInstanceOnVersion
        {
            get
            {
                return _lockNewInstanceOnVersion;
            }
            set
            {
                // Boxing a null bool? gives null, which ToBoolean turns into false, so only a
                // property that was never set reads back null.
                _lockNewInstanceOnVersion = Conversions.ToBoolean(value);
            }
        }

        #endregion
    }
}
