/*
 * Defines a route type that carries an extra RouteType tag, and an extension that registers it.
 * MapCustomRoute builds a CustomRoute with an MvcRouteHandler, turns the defaults object into a
 * RouteValueDictionary, adds the route to the collection under the given name, and returns it so
 * the caller can adjust it further.
 */
#pragma warning disable 1591

using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Web.Mvc;
using System.Web.Routing;

namespace Aras.Client.Core
{

    public class CustomRoute : Route
    {

        [SuppressMessage("Microsoft.Design", "CA1054")]
        public CustomRoute(string url, IRouteHandler routeHandler)
            : base(url, routeHandler)
        {
        }

        [SuppressMessage("Microsoft.Design", "CA1054")]
        public CustomRoute(string url, RouteValueDictionary defaults, IRouteHandler routeHandler)
            : base(url, defaults, routeHandler)
        {
        }

        [SuppressMessage("Microsoft.Design", "CA1054")]
        public CustomRoute(string url, RouteValueDictionary defaults, RouteValueDictionary constraints, IRouteHandler routeHandler)
            : base(url, defaults, constraints, routeHandler)
        {
        }

        [SuppressMessage("Microsoft.Design", "CA1054")]
        public CustomRoute(string url, RouteValueDictionary defaults, RouteValueDictionary constraints, RouteValueDictionary dataTokens, IRouteHandler routeHandler)
            : base(url, defaults, constraints, dataTokens, routeHandler)
        {
        }

        /// <summary>
        /// Tag set by MapCustomRoute from its type argument; the base Route never reads it.
        /// </summary>
        public RouteType RouteType
        {
            get;
            set;
        }
    }

    public static class RouteHelperExtensions
    {
        [SuppressMessage("Microsoft.Design", "CA1054")]
        public static CustomRoute MapCustomRoute(this RouteCollection routeCollection, RouteType type, string name, string url, object defaults)
        {
            // Checked explicitly because an extension method can be called on a null receiver
            // without a NullReferenceException at the call site.
            if (routeCollection == null)
            {
                throw new System.ArgumentNullException("routeCollection", "routeCollection cannot be a null reference");
            }
            // Defaults is assigned after construction, so the one-argument base constructor is
            // enough here.
            var result = new CustomRoute(url, new MvcRouteHandler()) { Defaults = CreateRouteValueDictionary(defaults), RouteType = type };
            routeCollection.Add(name, result);
            return result;
        }

        /// <summary>
        /// An IDictionary&lt;string, object&gt; is copied entry by entry; any other object has its
        /// public properties read as keys, so new { controller = "Home" } gives the key
        /// "controller" with value "Home".
        /// </summary>
        private static RouteValueDictionary CreateRouteValueDictionary(object values)
        {
            var dictionary = values as IDictionary<string, object>;
            if (dictionary != null)
            {
                return new RouteValueDictionary(dictionary);
            }
            return new RouteValueDictionary(values);
        }
    }
}
