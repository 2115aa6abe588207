/*
 * Factory contract for COM script: CreateRequest returns a new request object through the
 * IXmlHttpRequestComIncoming interface.
 */
namespace Aras.Client.Controls
{
	using System.Diagnostics.CodeAnalysis;
    using System.Runtime.InteropServices;
    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("A11C11A2-1A76-40f2-A45C-A62739A63571")]
    public interface IXmlHttpRequestManagerComIncoming
    {
        IXmlHttpRequestComIncoming CreateRequest();
	}
}
