/*
 * Adds the relationship's related_id and behavior to item data read from a database row,
 * converting both to strings.
 */
using Aras.IOM;
using Aras.VisualBasic;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
  internal class UpdatableRelationshipInfo : UpdatedItemInfoFromDb
  {
    internal string behavior;
    internal string related_id;

    /// <summary>
    /// The base constructor reads the same row before these two fields are set.
    /// </summary>
    internal UpdatableRelationshipInfo(IInnovatorDataSet rs) : base(rs)
    {
      related_id = Conversions.ToString(rs["related_id", null]);
      behavior = Conversions.ToString(rs["behavior", ""]);
    }
  }
}
