/*
 * Holds a fixed 32-character hexadecimal user id as a shared constant.
 */
namespace Aras.Server.Core
{
    internal static class SystemEventHelper
    {
        internal const string RootUserId = "AD30A6D8D3B642F5A2AFED1A4B02BEFA";
    }
}
