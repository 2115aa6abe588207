/*
 * Three browser kinds; Unknown is first, so default(BrowserType) is Unknown.
 */
using System.Web;

namespace Models.Helpers
{
    public enum BrowserType
    {
        Unknown,
        IE,
        FF
    }
}
