namespace Aras.Client.Controls
{
    /// <summary>
    /// The grid as a tree: a row with child rows opens and closes from its box in the first
    /// column, and each open or close is told to the host.
    /// </summary>
    internal class TreeGridContainer : GridContainer
    {
        internal delegate void TreeGridOpenNodeDelegate(string rowID);
        internal delegate void TreeGridCloseNodeDelegate(string rowID);

        internal event TreeGridOpenNodeDelegate TreeGridOpenNode;
        internal event TreeGridCloseNodeDelegate TreeGridCloseNode;

        internal override void SetExpanded(Grid.Row row, bool expanded)
        {
            if (row.Expanded == expanded || row.Children.Count == 0) return;
            base.SetExpanded(row, expanded);
            if (expanded)
            {
                if (TreeGridOpenNode != null) TreeGridOpenNode(row.Id);
            }
            else
            {
                if (TreeGridCloseNode != null) TreeGridCloseNode(row.Id);
            }
        }

        internal void ExpandAll()
        {
            SetAll(Grid.Rows, true);
        }

        internal void CollapseAll()
        {
            SetAll(Grid.Rows, false);
        }

        private void SetAll(System.Collections.Generic.List<Grid.Row> rows, bool expanded)
        {
            foreach (Grid.Row row in rows)
            {
                SetAll(row.Children, expanded);
                SetExpanded(row, expanded);
            }
        }
    }
}
