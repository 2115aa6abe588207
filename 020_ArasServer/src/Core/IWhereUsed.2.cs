/*
 * Queries properties by data source on a given database with command parameters.
 */
namespace Aras.Server.Core
{
    internal interface IWhereUsed
    {
        InnovatorDataSet GetPropertiesByDataSource(IInnovatorDatabase innovatorDatabase, string addItemTypeProps, string[] allTypeIds, string addPropertyCriteria, InnovatorDBCommandParameterCollection cmdParams);
    }
}
