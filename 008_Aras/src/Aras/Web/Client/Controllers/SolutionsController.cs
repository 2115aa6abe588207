/*
 * Returns the view whose name arrives in the view parameter, with no model.
 */
using System;
using System.Web.Mvc;

namespace Aras.Web.Client.Controllers
{
    public class SolutionsController : Controller
    {
        public ActionResult Index(string view)
        {
            return View(view);
        }
    }
}
