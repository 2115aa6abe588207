/*
 * Implemented by anything that can build a PrintDocument for the page settings it is given.
 */
namespace Aras.Printing
{
    using System.Drawing.Printing;

    public interface IPrintable
    {
        PrintDocument GetPrintDocument(PageSettings pageSettings);
    }
}
