/*
 * Constant names for the two feed kinds: discussion and board.
 */
namespace Aras.Server.SSVC
{
    class FeedType
    {
        internal const string Discussion = "DISCUSSION";
        internal const string Board = "BOARD";
    }
}
