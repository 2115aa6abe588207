/*
 * A restriction reports through Complete whether it is satisfied.
 */
namespace Aras.Server.Licensing
{
    internal interface IRestriction
    {
        bool Complete();
    }
}
