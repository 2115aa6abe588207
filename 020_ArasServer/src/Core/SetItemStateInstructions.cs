/*
 * Carries a single internal flag, LeaveNewVersionValueAsIs, with no behavior.
 */
namespace Aras.Server.Core
{
    class SetItemStateInstructions
    {
        internal bool LeaveNewVersionValueAsIs;
    }
}
