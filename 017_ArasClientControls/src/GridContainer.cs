/*
 * Turns a table XML into a tree of rows for the Grid it hosts, and exposes OnGrid methods that
 * raise its click, edit, menu and scroll events to the host. InitXML parses the whole document
 * into titles, widths, menu pairs and rows, then hands all four to Grid.SetContent in one call.
 * Opening and closing rows goes through the virtual SetExpanded, which TreeGridContainer overrides
 * to skip calls that change nothing and to report each change. Each OnGrid method raises its event
 * only when a handler is attached.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

namespace Aras.Client.Controls
{
    /// <summary>
    /// A grid loaded from a table XML (thead/th titles, columns/column widths, menu/menuitem
    /// entries and tr/td rows, a tr nested in a tr being its child row). It holds the Grid that
    /// paints the rows (Controls[0]) and raises the grid's events to its host.
    /// </summary>
    public class GridContainer : UserControl
    {
        /// <summary>
        /// The signatures of GridClick, GridEditCell, GridMenuClick and GridMenuInit match the
        /// methods of the same names in IProjectTreeComEvents; GridVScroll has no counterpart
        /// there.
        /// </summary>
        public delegate void GridClickDelegate(string rowID, int column);
        public delegate object GridEditCellDelegate(int type, string rowID, int column);
        public delegate void GridMenuClickDelegate(string menuItem, string menuRowID, int menuColumnPosition);
        public delegate bool GridMenuInitDelegate(string menuRowID, int menuColumnPosition, IPointWrapperComIncoming p);
        public delegate void GridVScrollDelegate(int y);

        internal event GridClickDelegate GridClick;
        internal event GridEditCellDelegate GridEditCell;
        internal event GridMenuClickDelegate GridMenuClick;
        internal event GridMenuInitDelegate GridMenuInit;
        internal event GridVScrollDelegate GridVScroll;

        /// <summary>
        /// The type GridEditCell is raised with when a cell is double-clicked for editing. A
        /// string returned by the host becomes the cell's text.
        /// </summary>
        internal const int EditCellStart = 0;

        /// <summary>
        /// Only the constructor assigns this field, so the Grid property always returns the same
        /// instance.
        /// </summary>
        private Grid grid;

        internal GridContainer()
        {
            // The grid receives this container, and DockStyle.Fill makes it cover the whole
            // control.
            grid = new Grid(this);
            grid.Dock = DockStyle.Fill;
            Controls.Add(grid);
        }

        internal Grid Grid
        {
            get { return grid; }
        }

        internal int HeaderHeight
        {
            get { return Grid.HeaderHeight; }
        }

        internal Color HeaderBackColor
        {
            get { return SystemColors.Control; }
        }

        /// <summary>
        /// The root element is taken as the table, and each section is read by a child path
        /// relative to it, so a missing thead, columns or menu just gives an empty list. Malformed
        /// text throws from LoadXml before SetContent runs, so the grid keeps its old content.
        /// </summary>
        internal void InitXML(string xml)
        {
            XmlDocument doc = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
            // With no resolver, external entities and DTDs that the XML refers to are not fetched
            // while it loads.
            doc.XmlResolver = null;
            doc.LoadXml(xml);
            XmlElement table = doc.DocumentElement;

            List<string> titles = new List<string>();
            foreach (XmlNode th in table.SelectNodes("thead/th")) titles.Add(th.InnerText);
            List<int> widths = new List<int>();
            foreach (XmlElement column in table.SelectNodes("columns/column"))
            {
                int width;
                // A width that is absent or not an integer, such as "wide", falls back to
                // Grid.DefaultColumnWidth, while width="120" gives 120.
                widths.Add(int.TryParse(column.GetAttribute("width"), out width) ? width : Grid.DefaultColumnWidth);
            }
            List<string[]> menu = new List<string[]>();
            foreach (XmlElement item in table.SelectNodes("menu/menuitem"))
            {
                string label = item.GetAttribute("label");
                // Each entry is {id, label}. Without an id attribute the label doubles as the id,
                // so <menuitem label="Open"/> gives {"Open", "Open"}.
                menu.Add(new string[] { item.HasAttribute("id") ? item.GetAttribute("id") : label, label });
            }
            List<Grid.Row> rows = new List<Grid.Row>();
            // Only tr elements directly under the table become top-level rows. Deeper ones go into
            // their parent row's Children, not into this list.
            ReadRows(table, null, rows);
            grid.SetContent(titles, widths, menu, rows);
        }

        private static void ReadRows(XmlElement parent, Grid.Row parentRow, List<Grid.Row> rows)
        {
            foreach (XmlNode node in parent.ChildNodes)
            {
                XmlElement tr = node as XmlElement;
                // Skips text nodes, comments and every element other than tr, including the td
                // cells read below.
                if (tr == null || tr.Name != "tr") continue;
                Grid.Row row = new Grid.Row();
                row.Id = tr.GetAttribute("id");
                row.Parent = parentRow;
                // Depth in the tree: a tr under a top-level tr gets 1, and one under that gets 2.
                row.Level = parentRow == null ? 0 : parentRow.Level + 1;
                // Only direct td children become cells, so the cells of nested rows are not mixed
                // into this row.
                foreach (XmlNode td in tr.SelectNodes("td")) row.Cells.Add(td.InnerText);
                rows.Add(row);
                // Recursing after the Add keeps document order, so a row always comes before its
                // own children.
                ReadRows(tr, row, row.Children);
            }
        }

        /// <summary>
        /// The ids of the rows shown (all their parents open), top to bottom.
        /// </summary>
        internal string GetVisibleItemIDs(string delim)
        {
            // The ids come in the order of grid.VisibleRows and are joined as they stand, without
            // escaping delim.
            List<string> ids = new List<string>();
            foreach (Grid.Row row in grid.VisibleRows) ids.Add(row.Id);
            return string.Join(delim, ids.ToArray());
        }

        internal void VScrollTo(int pos)
        {
            grid.ScrollTo(pos);
        }

        /// <summary>
        /// Opens or closes a row's children.
        /// </summary>
        internal virtual void SetExpanded(Grid.Row row, bool expanded)
        {
            // The flag is set before RowsChanged so the grid sees the new state. This base version
            // makes no check, so it still applies when the value is unchanged or the row has no
            // children.
            row.Expanded = expanded;
            grid.RowsChanged();
        }

        internal void OnGridClick(string rowID, int column)
        {
            if (GridClick != null) GridClick(rowID, column);
        }

        internal object OnGridEditCell(int type, string rowID, int column)
        {
            // Returns null when no handler is attached.
            return GridEditCell != null ? GridEditCell(type, rowID, column) : null;
        }

        internal void OnGridMenuClick(string menuItem, string menuRowID, int menuColumnPosition)
        {
            if (GridMenuClick != null) GridMenuClick(menuItem, menuRowID, menuColumnPosition);
        }

        internal bool OnGridMenuInit(string menuRowID, int menuColumnPosition, IPointWrapperComIncoming p)
        {
            // Short-circuits to false when no handler is attached.
            return GridMenuInit != null && GridMenuInit(menuRowID, menuColumnPosition, p);
        }

        internal void OnGridVScroll(int y)
        {
            if (GridVScroll != null) GridVScroll(y);
        }
    }
}
