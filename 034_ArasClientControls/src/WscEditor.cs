using System.Windows.Forms;

namespace Aras.Client.Controls
{
	/// <summary>
	/// The WSC editor's parts that its error list uses. The editor window is not in the code: its
	/// tree of item type nodes (named by type, with property nodes named by property below them)
	/// is handed to ErrorLookup.Tree.
	/// </summary>
	internal static class WscEditor
	{
		internal static class ErrorLookup
		{
			internal static TreeView Tree;

			/// <summary>
			/// Selects the node of an error's type, or of its property when there is one, and says
			/// so when the type has no node.
			/// </summary>
			public static void Lookup(string typeName, string propertyName)
			{
				TreeNode[] types = Tree == null ? new TreeNode[0] : Tree.Nodes.Find(typeName, false);
				if (types.Length == 0)
				{
					MessageBox.Show(WSCEditorResourseManager.GetString("CantFindType") + typeName);
					return;
				}
				TreeNode[] properties = string.IsNullOrEmpty(propertyName) ? new TreeNode[0] : types[0].Nodes.Find(propertyName, true);
				Tree.SelectedNode = properties.Length > 0 ? properties[0] : types[0];
			}
		}
	}
}
