using System.Drawing;

namespace Aras.Client.Controls
{
    /// <summary>
    /// Metrics of the diagram in pixels: margins round it, the plus boxes, the indents between
    /// nodes and between a node's text and image, and the text size guessed when there is no font.
    /// </summary>
    internal class StructureProperties
    {
        internal static Color bgcolor = Color.White;
        internal Color plus_bordercolor = Color.Gray;
        internal int hmargin = 10;
        internal int vmargin = 10;
        internal int plus_width = 9;
        internal int plus_indent = 2;
        internal int hindent = 10;
        internal int vindent = 20;
        internal int vhindent = 20;
        internal int vvindent = 10;
        internal int text_hindent = 4;
        internal int text_vindent = 4;
        internal int defCharWidth = 7;
        internal int defCharHeight = 13;
    }

    /// <summary>
    /// The line from a node to its parent.
    /// </summary>
    internal class Link
    {
        internal Color color = Color.Gray;
    }
}
