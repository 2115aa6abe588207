/*
 * Lets COM script callers, through IDispatch late binding, open a print dialog for an IPrintable
 * under a given document name.
 */
namespace Aras.Printing
{
    using System;
	using System.Runtime.InteropServices;

	[ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("A82C6436-376A-4b42-BAE2-1F69B459F56E")]
	public interface IPrintManagerComIncoming
    {
        void ShowPrintDialog(IPrintable printable, string documentName);
    }
}
