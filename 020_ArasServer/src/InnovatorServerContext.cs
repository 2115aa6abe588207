/*
 * Keeps one CallContext per HTTP request in HttpContext.Items so static code can reach it.
 * InitCurrent must run before Current, which returns null otherwise, and a second InitCurrent in
 * the same request throws because Items.Add rejects a duplicate key.
 */
using System.Web;

#pragma warning disable 1591

namespace Aras.Server
{
    internal class InnovatorServerContext
    {
        private const string ArasInnovatorServerContext = "Aras_InnovatorServerContext";
        private readonly Aras.Server.Core.CallContext _ccoVar;

        private InnovatorServerContext(Aras.Server.Core.CallContext cco)
        {
            _ccoVar = cco;
        }

        internal Aras.Server.Core.CallContext CCO
        {
            get
            {
                return _ccoVar;
            }
        }
        internal static InnovatorServerContext InitCurrent(Aras.Server.Core.CallContext cco)
        {
            var context = new InnovatorServerContext(cco);
            HttpContext.Current.Items.Add(ArasInnovatorServerContext, context);
            return context;
        }
        internal static InnovatorServerContext Current
        {
            get
            {
                return (InnovatorServerContext)HttpContext.Current.Items[ArasInnovatorServerContext];
            }
        }
    }
}
