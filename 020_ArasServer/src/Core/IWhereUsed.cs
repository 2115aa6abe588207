/*
 * Queries properties by data source for the given type ids, with extra criteria bound through
 * cmdParams.
 */
namespace Aras.Server.Core
{
    internal interface IWhereUsed
    {
        InnovatorDataSet GetPropertiesByDataSource(IInnovatorDatabase innovatorDatabase, string addItemTypeProps, string[] allTypeIds, string addPropertyCriteria, InnovatorDBCommandParameterCollection cmdParams);
    }
}
