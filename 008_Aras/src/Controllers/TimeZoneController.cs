/*
 * Converts time zone names between Windows and Olson forms over GET, returning each mapped name as
 * plain content.
 */
using System.Web.Mvc;
using Aras.Client.Core;

namespace Controllers
{
    public class TimeZoneController : Controller
    {
        [HttpGet]
        public ActionResult GetOlsonTimeZoneName(string windowsTimeZoneName)
        {
            // Each request builds its own mapping; the controller keeps no shared state.
            var timeZoneMapping = new TimeZoneMapping();
            return Content(timeZoneMapping.GetOlsonTimeZone(windowsTimeZoneName));
        }

        [HttpGet]
        public ActionResult GetWindowTimeZoneName(string olsonTimeZoneName)
        {
            var timeZoneMapping = new TimeZoneMapping();
            return Content(timeZoneMapping.GetWindowsTimeZone(olsonTimeZoneName));
        }
    }
}
