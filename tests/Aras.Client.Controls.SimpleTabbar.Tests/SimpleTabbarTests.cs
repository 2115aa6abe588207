/*
 * Fills a SimpleTabbar with tabs a, b and c, labelled Alpha, Beta and Gamma, and checks selection,
 * lookup by id or label, hiding, reordering and disabling. GetTabOrder joins the visible tab ids
 * with the given separator, or with commas when the separator is null.
 */
using System.Windows.Forms;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class SimpleTabbarTests
    {
        private static void WithTabs(System.Action<SimpleTabbar> steps)
        {
            FormHost.Run(form =>
            {
                SimpleTabbar tabs = new SimpleTabbar { Dock = DockStyle.Fill };
                form.Controls.Add(tabs);
                tabs.AddTab("a", "Alpha");
                tabs.AddTab("b", "Beta");
                tabs.AddTab("c", "Gamma");
                steps(tabs);
            });
        }

        [Fact]
        public void TabsAreSelectedAndFoundByIdAndLabel()
        {
            WithTabs(tabs =>
            {
                tabs.SelectTab("b");
                Assert.Equal("b", tabs.GetSelectedTab());
                Assert.Equal("c", tabs.GetTabId("Gamma"));
                Assert.Equal("Alpha", tabs.GetTabLabel("a"));
                tabs.RemoveTabByLabel("Beta");
                Assert.Equal("a;c", tabs.GetTabOrder(";"));
            });
        }

        [Fact]
        public void AHiddenTabComesBackAtItsFirstPlace()
        {
            WithTabs(tabs =>
            {
                // Hidden tabs drop out of the order; when shown again in reverse order, each one
                // returns to its own earlier place, not to the end.
                tabs.SetTabVisible("a", false);
                tabs.SetTabVisible("b", false);
                Assert.Equal("c", tabs.GetTabOrder(null));
                tabs.SetTabVisible("b", true);
                tabs.SetTabVisible("a", true);
                Assert.Equal("a,b,c", tabs.GetTabOrder(null));
            });
        }

        [Fact]
        public void TheHostReordersTheTabsByIdOrLabel()
        {
            WithTabs(tabs =>
            {
                tabs.SelectTab("b");
                tabs.SetTabOrder("c|a|b", "|");
                Assert.Equal("c,a,b", tabs.GetTabOrder(null));
                // Reordering by label takes a comma-separated list, and neither reorder moves the
                // selection away from b.
                tabs.SetTabOrderByLabel("Alpha,Gamma,Beta");
                Assert.Equal("a,c,b", tabs.GetTabOrder(null));
                Assert.Equal("b", tabs.GetSelectedTab());
            });
        }

        [Fact]
        public void ADisabledTabIsNotSelected()
        {
            WithTabs(tabs =>
            {
                tabs.SelectTab("a");
                // Selecting a disabled tab is ignored, and the earlier selection stays.
                tabs.SetTabEnabled("c", false);
                tabs.SelectTab("c");
                Assert.Equal("a", tabs.GetSelectedTab());
            });
        }
    }
}
