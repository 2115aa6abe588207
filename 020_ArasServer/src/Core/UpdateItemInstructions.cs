/*
 * Groups the flags and parameters that steer an item update, where every flag starts false except
 * AllowDoVersion.
 */
using Aras.IOM;
using Aras.VisualBasic;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
  internal class UpdateItemInstructions
  {
    internal bool IgnorePermissions;
    internal bool AllowUpdateWithoutLock;
    internal bool PostponeUniqueConstraintModification;
    internal bool RebuildUniqueConstraint;
    internal bool RebuildKeyedName;
    internal bool AllowDoVersion = true;
    /// <summary>
    /// Four slots, each null until a caller fills it.
    /// </summary>
    internal object[] Md5Params = new object[4];
  }
}
