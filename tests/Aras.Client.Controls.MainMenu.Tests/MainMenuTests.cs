/*
 * Loads the menu described by menu.xml into a MainMenu docked on a shown form and checks it
 * through its COM-facing interfaces. The bar holds the menus file and help; file holds New, a
 * separator and the checked Autosave item, and help holds the single item about. Menus are reached
 * with FindMenu and items with FindItem. Clicks on the underlying ToolStrip items must come back
 * to the host as OnSelect or OnCheck.
 */
using System.Windows.Forms;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class MainMenuTests
    {
        /// <summary>
        /// Shows the menu of menu.xml (beside the control's assembly) and runs the steps on it.
        /// </summary>
        private static void WithMenu(System.Action<MainMenu> steps)
        {
            FormHost.Run(form =>
            {
                MainMenu menu = new MainMenu { XML = "menu.xml", Dock = DockStyle.Top };
                form.Controls.Add(menu);
                steps(menu);
            });
        }

        [Fact]
        public void TheMenuOfTheXmlFileIsBuiltAndFound()
        {
            WithMenu(menu =>
            {
                IMenuContainerComIncoming file = (IMenuContainerComIncoming)menu.FindMenu("file");
                Assert.Equal(3, file.GetItemsCount());
                Assert.Equal("New", file.GetItemAt(0).GetItemName());
                Assert.Equal("file", menu.FindItem("new").GetParentItem().GetId());
                Assert.True(((IMenuCheckedElementComIncoming)menu.FindItem("autosave")).GetCheck());
                // 'file' is a menu, not an item, so FindItem does not find it although FindMenu
                // does.
                Assert.Null(menu.FindItem("file"));
            });
        }

        [Fact]
        public void ItemsAreAddedRenamedAndDeleted()
        {
            WithMenu(menu =>
            {
                IMenuContainerComIncoming help = (IMenuContainerComIncoming)menu.FindMenu("help");
                help.AddItem("Contents", "contents", true, 0);
                Assert.Equal("contents", help.GetItemAt(0).GetId());
                // Renaming changes only the label: FindItemName finds the item under its new label
                // with its id unchanged.
                menu.FindItem("contents").SetLabel("Index");
                Assert.Equal("contents", help.FindItemName("Index").GetId());
                help.DeleteItem("about");
                Assert.Equal(1, help.GetItemsCount());
            });
        }

        [Fact]
        public void TheMenuBarAndAMenuWithASeparatorFindTheirItems()
        {
            WithMenu(menu =>
            {
                IMenuContainerComIncoming file = (IMenuContainerComIncoming)menu.FindMenu("file");
                // Autosave lies after the separator.
                Assert.Equal("autosave", file.FindItemName("Autosave").GetId());
                // The parent of a top menu is the bar itself, which answers the same container
                // calls as a menu.
                IMenuContainerComIncoming bar = (IMenuContainerComIncoming)file.GetParentItem();
                Assert.Equal(2, bar.GetItemsCount());
                Assert.Equal("file", bar.GetItemAt(0).GetId());
                Assert.Equal("help", bar.FindItem("help").GetId());
                Assert.Equal("help", bar.FindItemName("Help").GetId());
                bar.DeleteItem("file");
                Assert.Equal(1, bar.GetItemsCount());
            });
        }

        [Fact]
        public void ASeparatorOfAMenuIsReturnedByItsIndex()
        {
            WithMenu(menu =>
            {
                IMenuContainerComIncoming file = (IMenuContainerComIncoming)menu.FindMenu("file");
                // Index 1 of file is the separator, which is still returned as an element with
                // file as its parent.
                Assert.IsType<MenuSeparator>(file.GetItemAt(1));
                Assert.Equal("file", file.GetItemAt(1).GetParentItem().GetId());
            });
        }

        [Fact]
        public void ClicksReachTheHostAsSelectAndCheck()
        {
            WithMenu(menu =>
            {
                string selected = null, checkedId = null;
                // Both handlers only record the id they are given, so each assert shows which
                // event a click raised.
                menu.OnSelect += item => selected = item.GetId();
                menu.OnCheck += item => checkedId = item.GetId();
                ((ToolStripItem)menu.FindItem("new")).PerformClick();
                Assert.Equal("new", selected);
                ((ToolStripItem)menu.FindItem("autosave")).PerformClick();
                Assert.Equal("autosave", checkedId);
                // The click raised OnCheck and also cleared the check that menu.xml gave Autosave.
                Assert.False(((IMenuCheckedElementComIncoming)menu.FindItem("autosave")).GetCheck());
                // A path through ordinary items is walked without error.
                menu.ClickAtPath("file->new");
            });
        }
    }
}
