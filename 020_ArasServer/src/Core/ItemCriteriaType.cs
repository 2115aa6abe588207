/*
 * Kinds of item selection criteria use single-bit values 1 to 8, and there are two comparison
 * conditions.
 */
namespace Aras.Server.Core
{
    internal enum ItemCriteriaType
    {
        Id = 1,
        Where = 2,
        Idlist = 4,
        WhereProps = 8
    }

    internal enum ItemCriteriaCondition
    {
        Equal = 1,
        NotEqual = 2
    }
}
