/*
 * Four route kinds: Solutions, Modules, TimeZone and Tests; Solutions is the default value, being
 * first.
 */
namespace Aras.Client.Core
{
    public enum RouteType
    {
        Solutions,
        Modules,
        TimeZone,
        Tests
    }
}
