/*
 * Core enums and one constant shared across the server: date patterns, data types, workflow path
 * timing, versioning disciplines, item criteria, implementation kinds, floating scope and
 * permissions.
 */
using System.Security.Cryptography;
using Aras.Server.Core.MetaDataInfo;

namespace Aras.Server.Core
{
  /// <summary>
  /// Values are distinct bits, but the enum lacks [Flags], so combined values print as numbers.
  /// </summary>
  internal enum InnovatorDatePatterns
  {
    undefined = 0,
    short_date = 1,
    short_date_time = 2,
    long_date = 4,
    long_date_time = 8
  }

  /// <summary>
  /// Each type owns one bit, 0x00001 to 0x80000, so a mask such as string_ | text_ = 0x3 can test
  /// several types at once.
  /// </summary>
  internal enum InnovatorDataType
  {
    undefined = 0x00000,
    string_ = 0x00001,
    text_ = 0x00002,
    integer_ = 0x00004,
    float_ = 0x00008,
    decimal_ = 0x00010,
    boolean_ = 0x00020,
    date_ = 0x00040,
    image_ = 0x00080,
    md5_ = 0x00100,
    sequence_ = 0x00200,
    item_ = 0x00400,
    list_ = 0x00800,
    filter_list_ = 0x01000,
    color_list_ = 0x02000,
    color_ = 0x04000,
    federated_ = 0x08000,
    formatted_text_ = 0x10000,
    foreign_ = 0x20000,
    ml_string_ = 0x40000,
    mv_list_ = 0x80000
  }

  internal enum TypeOfWorkflowMapPathMethod : int
  {
      Post
    , Pre
  }

  internal enum VersioningDisciplineType : int
  {
      None
      , Automatic
      , Baseline
      , Manual
  }

  /// <summary>
  /// Starts at 1, so default(ItemCriteriaCondition) is 0, which no member names.
  /// </summary>
  internal enum ItemCriteriaCondition : int
  {
      Equal = 1
      , NotEqual
  }

  internal enum ItemCriteriaType : int
  {
      Id = 0x0001
      , Where = 0x0002
      , Idlist = 0x0004
  }

  internal static class SystemEventHelper
  {
      internal const string RootUserId = "AD30A6D8D3B642F5A2AFED1A4B02BEFA";
  }

  internal enum ImplementationType : byte
  {
    Table,
    Polymorphic
  }

  internal enum ItemsAffectedByFloating : byte
  {
    ItemsInCurrentConfiguration,
    AllItems
  }

  internal enum PermissionType : byte
  {
    can_get,
    can_add,
    can_discover,
    can_update,
    can_delete,
    can_change_access
  }
}
