/*
 * Server event versions, where All is 0 and the numbered versions equal their number.
 */
namespace Aras.Server.Core.MetaDataInfo
{
    internal enum ServerEventVersion
    {
        All = 0,
        Version1 = 1,
        Version2 = 2
    }
}
