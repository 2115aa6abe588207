/*
 * Date display patterns, using single-bit values 1, 2, 4 and 8, with undefined as 0.
 */
namespace Aras.Server.Core
{
    internal enum InnovatorDatePatterns
    {
        undefined = 0,
        short_date = 1,
        short_date_time = 2,
        long_date = 4,
        long_date_time = 8
    }
}
