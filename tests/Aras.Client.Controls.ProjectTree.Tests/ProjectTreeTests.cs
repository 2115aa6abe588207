/*
 * Loads a fixed project of two work packages and three tasks into a ProjectTree on a shown form.
 * It checks the rows the tree shows, the dates it computes and how it answers the host. A task's
 * end comes from its end-date or, lacking one, from its start and duration, and its duration comes
 * from the two dates. Grid clicks are sent by calling the grid's protected OnMouseDown through
 * reflection. Predecessors that cannot be parsed, or that name a missing task number, make Load
 * throw.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class ProjectTreeTests
    {
        // Two work packages and three tasks; Review follows Specify, Code follows Review.
        internal const string ProjectXml = @"<project><input-date-format>MM/dd/yyyy</input-date-format>
<table><thead><th>Task</th><th>N</th></thead><columns><column width='150'/><column width='30'/></columns>
<tr id='W1'><td>Design</td><tr id='T1'><td>Specify</td><td>1</td></tr><tr id='T2'><td>Review</td><td>2</td></tr></tr>
<tr id='W2'><td>Build</td><tr id='T3'><td>Code</td><td>3</td></tr></tr></table>
<wbs id='W1'><label>Design</label>
<task id='T1'><num>1</num><label>Specify</label><start-date>03/04/2024</start-date><end-date>03/07/2024</end-date></task>
<task id='T2'><num>2</num><label>Review</label><start-date>03/08/2024</start-date><end-date>03/08/2024</end-date><predecessor>PRED</predecessor></task></wbs>
<wbs id='W2'><label>Build</label>
<task id='T3'><num>3</num><label>Code</label><start-date>03/11/2024</start-date><duration>5</duration><predecessor>2FS</predecessor></task></wbs></project>";

        private static void WithTree(Action<ProjectTree> steps)
        {
            FormHost.Run(form =>
            {
                ProjectTree tree = new ProjectTree { Dock = DockStyle.Fill };
                form.Controls.Add(tree);
                // Each test fills the PRED marker itself; here it becomes task number 1, while
                // other tests put an empty or malformed value there.
                tree.Load(ProjectXml.Replace("PRED", "1"));
                steps(tree);
            });
        }

        private static ITaskComIncoming TaskNumber(ProjectTree tree, int number)
        {
            return tree.GetProject().GetTaskByNumber(number);
        }

        [Fact]
        public void ALoadedProjectShowsEveryRowAndItsTasksDates()
        {
            WithTree(tree =>
            {
                // The ids come back in row order with commas on both sides, each work package
                // before its tasks.
                Assert.Equal(",W1,T1,T2,W2,T3,", tree.GetVisibleItemsIds());
                ITaskComIncoming code = TaskNumber(tree, 3);
                Assert.Equal("T3", code.GetId());
                Assert.Equal(new DateTime(2024, 3, 11), code.GetStartDate());
                // Code has no end-date, so its end is its start moved by its duration of 5 days.
                Assert.Equal(new DateTime(2024, 3, 16), code.GetEndDate());
                // Specify's duration is the 3 days between its start-date and end-date.
                Assert.Equal(3, TaskNumber(tree, 1).GetDuration());
                Assert.Equal("2FS", code.GetPredecessor());
            });
        }

        [Fact]
        public void MovingATaskStartPastItsEndKeepsItsLength()
        {
            WithTree(tree =>
            {
                ITaskComIncoming specify = TaskNumber(tree, 1);
                // The new start lies after the old end, and the end moves with it so that end
                // minus start stays 3 days.
                specify.SetStartDate(new DateTime(2024, 3, 10));
                Assert.Equal(new DateTime(2024, 3, 13), specify.GetEndDate());
                tree.Refresh();
            });
        }

        [Fact]
        public void AProjectLoadedBeforeTheControlIsShownStays()
        {
            FormHost.Run(form =>
            {
                // The project is loaded while the tree has no parent, and the rows must still be
                // there once the tree is added.
                ProjectTree tree = new ProjectTree();
                tree.Load(ProjectXml.Replace("PRED", "1"));
                form.Controls.Add(tree);
                Assert.Equal(",W1,T1,T2,W2,T3,", tree.GetVisibleItemsIds());
            });
        }

        [Fact]
        public void CollapseAllLeavesTheWorkPackagesAndExpandAllShowsTheTasksAgain()
        {
            WithTree(tree =>
            {
                tree.CollapseAll();
                string visible = tree.GetVisibleItemsIds();
                // IsTaskVisible takes the id list just read and must report the hidden task 3 as
                // not shown.
                Assert.Equal(",W1,W2,", visible);
                Assert.False(tree.IsTaskVisible(visible, tree.GetProject().GetTaskByNumber(3)));
                tree.ExpandAll();
                Assert.Equal(",W1,T1,T2,W2,T3,", tree.GetVisibleItemsIds());
            });
        }

        [Fact]
        public void TheScaleFollowsSetDeltaAndFallsBackToDays()
        {
            WithTree(tree =>
            {
                // Each scale is set and drawn in turn; the last one, year, is then the delta that
                // task 2 reports.
                foreach (string scale in new[] { "week", "month", "quarter", "year" })
                {
                    tree.SetDelta(scale);
                    tree.Refresh();
                }
                Assert.Equal(Times_Fields.YEAR, TaskNumber(tree, 2).GetDelta());
                // Spaces and case are ignored, and a name the tree does not know falls back to
                // DAY.
                tree.SetDelta(" Week ");
                Assert.Equal(Times_Fields.WEEK, tree.GetProject().GetDelta());
                tree.SetDelta("fortnight");
                Assert.Equal(Times_Fields.DAY, tree.GetProject().GetDelta());
            });
        }

        [Fact]
        public void ClicksOnTheGridOpenAndCloseRowsAndReachTheHost()
        {
            WithTree(tree =>
            {
                string clicked = null;
                string menuRow = null;
                tree.GridClick += (row, column) => clicked = row + ":" + column;
                tree.GridMenuInit += (row, column, point) => { menuRow = row + ":" + point.Y; return false; };
                Control grid = FindGrid(tree);

                // A left click at x 5 on the first data row collapses W1, hiding T1 and T2.
                Click(grid, MouseButtons.Left, 5, 25);
                Assert.Equal(",W1,W2,T3,", tree.GetVisibleItemsIds());
                // With W1 collapsed, y 65 lands on T3's row, and x 160 lies past the first
                // column's width of 150, so the click lands in column 1.
                Click(grid, MouseButtons.Left, 160, 65);
                Assert.Equal("T3:1", clicked);
                // A right click raises GridMenuInit with the row and the clicked point; y 45 now
                // lands on W2.
                Click(grid, MouseButtons.Right, 40, 45);
                Assert.Equal("W2:45", menuRow);
                Click(grid, MouseButtons.Left, 5, 25);
                Assert.Equal(",W1,T1,T2,W2,T3,", tree.GetVisibleItemsIds());
            });
        }

        [Fact]
        public void AProjectCanBeLoadedFromAnAddressBesideTheControls()
        {
            // The file is written beside the assembly that holds InternalUtils, and Load is given
            // only its name.
            string file = Path.Combine(Path.GetDirectoryName(typeof(InternalUtils).Assembly.Location), "project017.xml");
            File.WriteAllText(file, ProjectXml.Replace("PRED", ""));
            try
            {
                FormHost.Run(form =>
                {
                    ProjectTree tree = new ProjectTree();
                    form.Controls.Add(tree);
                    tree.Load("project017.xml");
                    Assert.Equal(",W1,T1,T2,W2,T3,", tree.GetVisibleItemsIds());
                });
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Theory]
        [InlineData("1, 2", "Invalid predecessor format")]
        [InlineData("9", "No task has the number 9")]
        public void ABadPredecessorFailsTheLoad(string predecessor, string message)
        {
            FormHost.Run(form =>
            {
                ProjectTree tree = new ProjectTree();
                form.Controls.Add(tree);
                // '1, 2' is rejected as a bad format and '9' as a missing task number; the check
                // only looks for each expected phrase in the message.
                Exception e = Assert.ThrowsAny<Exception>(() => tree.Load(ProjectXml.Replace("PRED", predecessor)));
                Assert.Contains(message, e.Message);
            });
        }

        private static Control FindGrid(Control parent)
        {
            // Searches depth first through nested controls and returns the first one whose type is
            // named Grid, or null.
            foreach (Control child in parent.Controls)
            {
                if (child.GetType().Name == "Grid") return child;
                Control found = FindGrid(child);
                if (found != null) return found;
            }
            return null;
        }

        private static void Click(Control grid, MouseButtons button, int x, int y)
        {
            // OnMouseDown is protected on Control, so it is reached through reflection, with one
            // click and no wheel delta.
            MethodInfo onMouseDown = typeof(Control).GetMethod("OnMouseDown", BindingFlags.Instance | BindingFlags.NonPublic);
            onMouseDown.Invoke(grid, new object[] { new MouseEventArgs(button, 1, x, y, 0) });
        }
    }
}
