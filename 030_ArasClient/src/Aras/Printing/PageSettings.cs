namespace Aras.Printing
{
    using System.Drawing;

    /// <summary>
    /// Page settings handed to an IPrintable, with the areas it lays its pages out in.
    /// </summary>
    public class PageSettings : System.Drawing.Printing.PageSettings
    {
        /// <summary>
        /// The printable area, turned with the page when it is landscape.
        /// </summary>
        public RectangleF PrintableAreaI
        {
            get
            {
                RectangleF area = PrintableArea;
                return Landscape ? new RectangleF(area.Y, area.X, area.Height, area.Width) : area;
            }
        }

        /// <summary>
        /// The page inside its margins.
        /// </summary>
        public RectangleF ContentAreaI
        {
            get
            {
                Rectangle page = Bounds;
                return RectangleF.FromLTRB(page.Left + Margins.Left, page.Top + Margins.Top, page.Right - Margins.Right, page.Bottom - Margins.Bottom);
            }
        }
    }
}
