/*
 * Answers GET requests that convert a time zone name between the Windows and Olson naming schemes,
 * returning the result as the raw response body; a new TimeZoneMapping is created for each
 * request.
 */
using System.Web.Mvc;
using System.Web.Script.Serialization;
using Aras.Client.Core;

namespace Aras.Web.Client.Controllers
{
    public class TimeZoneController : Controller
    {
        [HttpGet]
        public ActionResult GetOlsonTimeZoneName(string windowsTimeZoneName)
        {
            TimeZoneMapping timeZoneMapping = new TimeZoneMapping();
            return Content(timeZoneMapping.GetOlsonTimeZone(windowsTimeZoneName));
        }

        [HttpGet]
        public ActionResult GetWindowTimeZoneName(string olsonTimeZoneName)
        {
            TimeZoneMapping timeZoneMapping = new TimeZoneMapping();
            return Content(timeZoneMapping.GetWindowsTimeZone(olsonTimeZoneName));
        }
    }
}
