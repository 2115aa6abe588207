// Stand-in for System.Web.Helpers.Json (ASP.NET Web Pages), which Mono's MVC 3 set does not ship:
// only Encode, which 008's MethodsExUtils calls, handed on to System.Web.Extensions' serializer.
using System.Web.Script.Serialization;

namespace System.Web.Helpers
{
    public static class Json
    {
        public static string Encode(object value)
        {
            return new JavaScriptSerializer().Serialize(value);
        }
    }
}
