/*
 * Extends the Razor view engine so that requests routed through a CustomRoute find their views
 * under a folder chosen by the route. Both lookups map the view name to a full .cshtml path based
 * on the route's RouteType, then pass it to the standard RazorViewEngine lookup; other route types
 * keep the original name. Full views support Solutions, Modules and Tests routes, while partial
 * views support only Solutions and Modules.
 */
using System;
using System.Web.Mvc;
using System.Globalization;

namespace Aras.Client.Core
{
    public class InnovatorRazorViewEngine : RazorViewEngine
    {
        public override ViewEngineResult FindPartialView(
            ControllerContext controllerContext,
            string partialViewName,
            bool useCache)
        {
            if (controllerContext == null)
            {
                throw new ArgumentNullException("controllerContext");
            }

            // Requests from any route that is not a CustomRoute use the default lookup with the
            // name unchanged.
            var route = (controllerContext.RouteData.Route as CustomRoute);
            if (route == null)
            {
                return base.FindPartialView(controllerContext, partialViewName, useCache);
            }

            string newPartialViewName = partialViewName;
            switch (route.RouteType)
            {
                case RouteType.Solutions:
                    newPartialViewName = GetPathToViewForSolutions(controllerContext, partialViewName);
                    break;
                case RouteType.Modules:
                    newPartialViewName = GetPathToViewForModules(controllerContext, partialViewName);
                    break;
            }

            return base.FindPartialView(controllerContext, newPartialViewName, useCache);
        }

        public override ViewEngineResult FindView(
            ControllerContext controllerContext,
            string viewName,
            string masterName,
            bool useCache)
        {
            if (controllerContext == null)
            {
               throw new ArgumentNullException("controllerContext", "controllerContext cannot be a null reference");
            }

            var route = (controllerContext.RouteData.Route as CustomRoute);
            if (route == null)
            {
                return base.FindView(controllerContext, viewName, masterName, useCache);
            }

            string newViewName = viewName;
            switch (route.RouteType)
            {
                case RouteType.Solutions:
                    newViewName = GetPathToViewForSolutions(controllerContext, viewName);
                    break;
                case RouteType.Modules:
                    newViewName = GetPathToViewForModules(controllerContext, viewName);
                    break;
                case RouteType.Tests:
                    newViewName = GetPathToViewForTests(viewName);
                    break;
            }

            return base.FindView(controllerContext, newViewName, masterName, useCache);
        }

        private static string GetPathToViewForSolutions(ControllerContext controllerContext, string viewName)
        {
            // The solution route value is cast to string, so a non-string value throws
            // InvalidCastException. For solution "Demo", view "Index" maps to
            // "~/Solutions/Demo/Views/Index.cshtml"; a missing value leaves the folder empty,
            // giving "~/Solutions//Views/Index.cshtml".
            string solutionName = (string)controllerContext.RouteData.Values["solution"];
            const string viewLocationFormat = @"~/Solutions/{0}/Views/{1}.cshtml";
            return string.Format(CultureInfo.InvariantCulture, viewLocationFormat, new object[] { solutionName, viewName });
        }

        private static string GetPathToViewForModules(ControllerContext controllerContext, string viewName)
        {
            // Same mapping under ~/Modules using the module route value; for example, module
            // "Core" and view "Edit" give "~/Modules/Core/Views/Edit.cshtml".
            string moduleName = (string)controllerContext.RouteData.Values["module"];
            const string viewLocationFormat = @"~/Modules/{0}/Views/{1}.cshtml";
            return string.Format(CultureInfo.InvariantCulture, viewLocationFormat, new object[] { moduleName, viewName });
        }

        private static string GetPathToViewForTests(string viewName)
        {
            // Tests views ignore route values and all come from one shared folder.
            const string viewLocationFormat = @"~/Tests/CommonFiles/{0}.cshtml";
            return string.Format(CultureInfo.InvariantCulture, viewLocationFormat, new object[] { viewName });
        }
    }
}
