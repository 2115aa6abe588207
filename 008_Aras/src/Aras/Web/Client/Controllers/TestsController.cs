/*
 * Resolves the test case name for testName through IncludeTestsConfig.Instance, then renders the
 * requested view with a TestsModel carrying both names.
 */
using System;
using System.Web.Mvc;
using Aras.Client.Core;

namespace Aras.Web.Client.Controllers
{
    public class TestsModel
    {
        public string TestCase { get; set; }
        public string TestName { get; set; }
    }

    public class TestsController : Controller
    {
        public ActionResult Index(string view, string testName)
        {
            string testCaseName = IncludeTestsConfig.Instance.GetTestCaseName(testName);

            return View(view, new TestsModel() { TestCase = testCaseName, TestName = testName });
        }
    }
}
