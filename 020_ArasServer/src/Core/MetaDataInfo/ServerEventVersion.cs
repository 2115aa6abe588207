/*
 * Server event versions; All is 0, so it is also the default value.
 */
namespace Aras.Server.Core.MetaDataInfo
{
  internal enum ServerEventVersion : int
  {
    All = 0,
    Version1 = 1,
    Version2 = 2
  }
}
