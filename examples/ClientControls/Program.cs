// Example: hosts the client controls in a form, as a page hosts them, and calls a job of each.
// Run under xvfb-run; with a file name as argument it saves a screenshot of the form there.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using Aras.Client.Controls;
using MainMenu = Aras.Client.Controls.MainMenu;
using ColorDialog = Aras.Client.Controls.ColorDialog;
using Splitter = Aras.Client.Controls.Splitter;
using Calendar = Aras.Client.Controls.Calendar;

/// <summary>
/// Main docks the controls into one form, and once the form is shown its Shown handler drives each
/// control in turn, printing one line per control; a one-second timer then saves the screenshot,
/// answers the colour dialog for the user and closes the form, which ends Application.Run.
/// </summary>
static class Program
{
    // A project of two work packages and three tasks; task 3 follows task 2 (finish to start).
    const string ProjectXml = @"<project><input-date-format>MM/dd/yyyy</input-date-format>
<table><thead><th>Task</th><th>N</th><th>Pred</th></thead><columns><column width='130'/><column width='30'/><column width='40'/></columns>
<tr id='W1'><td>Design</td><tr id='T1'><td>Specify</td><td>1</td></tr><tr id='T2'><td>Review</td><td>2</td><td>1</td></tr></tr>
<tr id='W2'><td>Build</td><tr id='T3'><td>Code</td><td>3</td><td>2FS</td></tr></tr></table>
<wbs id='W1'><task id='T1'><num>1</num><label>Specify</label><start-date>03/04/2024</start-date><end-date>03/15/2024</end-date><progress>60</progress></task>
<task id='T2'><num>2</num><label>Review</label><start-date>03/18/2024</start-date><duration>4</duration><predecessor>1</predecessor></task></wbs>
<wbs id='W2'><task id='T3'><num>3</num><label>Code</label><start-date>03/25/2024</start-date><duration>20</duration><predecessor>2FS</predecessor></task></wbs></project>";

    /// <summary>
    /// Windows Forms controls and the modal colour dialog expect to run on a single-threaded
    /// apartment thread.
    /// </summary>
    [STAThread]
    static void Main(string[] args)
    {
        // A manual position keeps the form at a known place on the screen, which matters because
        // the screenshot copies screen pixels under the form's client area rather than drawing the
        // form itself.
        Form form = new Form { Text = "Client controls", ClientSize = new Size(760, 420), StartPosition = FormStartPosition.Manual, Location = new Point(20, 20) };
        SimpleTabbar tabs = new SimpleTabbar { Dock = DockStyle.Fill };
        Splitter splitter = new Splitter { Dock = DockStyle.Left, Width = 6 };
        IEHostTestControl.Control hostTest = new IEHostTestControl.Control { Dock = DockStyle.Left, Width = 60, BackColor = Color.LightSteelBlue };
        MainMenu menu = new MainMenu { XML = "menu.xml", Dock = DockStyle.Top, Height = 26 };
        // Mono's month calendar leaves its day grid blank in the default 8.25 pt font; 8 pt draws it.
        Calendar calendar = new Calendar { Dock = DockStyle.Right, Width = 270, Font = new Font(FontFamily.GenericSansSerif, 8), FormatStr = "short_date_time", ShowNow = "true" };
        ProjectTree projectTree = new ProjectTree { Dock = DockStyle.Bottom, Height = 160, XML = ProjectXml };
        // Windows Forms docks controls in reverse order of this array, so projectTree takes the
        // bottom first, then menu the top, calendar the right, hostTest the left edge and splitter
        // the strip beside it, and tabs, docked last, fills what remains.
        form.Controls.AddRange(new Control[] { tabs, splitter, hostTest, calendar, menu, projectTree });
        // The handler is attached before the form is shown, so the click on "new" in the Shown
        // handler is printed through it.
        menu.OnSelect += item => Console.WriteLine("021 menu: selected " + item.GetId());

        // Shown is raised after the form is first displayed, so every call below works on controls
        // that already exist and are on the screen.
        form.Shown += delegate
        {
            Console.WriteLine("021 menu: File has " + ((IMenuContainerComIncoming)menu.FindMenu("file")).GetItemsCount() + " items");
            ((ToolStripItem)menu.FindItem("new")).PerformClick();
            tabs.AddTab("general", "General");
            tabs.AddTab("files", "Files");
            tabs.AddTab("history", "History");
            tabs.SelectTab("files");
            Console.WriteLine("022 tabs: " + tabs.GetTabOrder(",") + ", selected " + tabs.GetSelectedTab());
            StructureContainer structure = new StructureContainer();
            tabs.TabPages["files"].Controls.Add(structure);
            structure.InitXML("<Item id='1'><keyed_name>Bike</keyed_name><relatedItems><Item id='2' loaded='1'><keyed_name>Wheel</keyed_name></Item></relatedItems></Item>");
            structure.GetRootItem().AddChildItem("Frame");
            structure.GetRootItem().Expand(false);
            // Line breaks are removed so that the structure prints on one console line.
            Console.WriteLine("024 structure: " + structure.GetStructure().Replace("\n", ""));
            VaultApplet vault = new VaultApplet { Visible = false };
            form.Controls.Add(vault);
            // Application.StartupPath makes the path absolute, so the file is found whatever the
            // current directory is.
            Console.WriteLine("031 vault: menu.xml has " + vault.GetFileSize(Application.StartupPath + "/menu.xml") + " bytes, MD5 " + vault.GetFileChecksum(Application.StartupPath + "/menu.xml"));
            calendar.SetDate("2024-03-05T10:30:00");
            Console.WriteLine("010 calendar: " + calendar.GetDate());
            projectTree.SetDelta("week");
            // The XML gives task 3 the start 03/25/2024, read with its MM/dd/yyyy input format, so
            // an unchanged date prints as 2024-03-25.
            Console.WriteLine("017 project tree: rows " + projectTree.GetVisibleItemsIds() + ", task 3 starts " + projectTree.GetProject().GetTaskByNumber(3).GetStartDate().ToString("yyyy-MM-dd"));
            Utils utils = new Utils();
            // In de-DE the dot groups thousands and the comma marks decimals, so "1.234,5" reads
            // as 1234.5.
            Console.WriteLine("030 utils: 1.234,5 is a de-DE number: " + utils.IsValueNumber("1.234,5", "de-DE") + ", time zone " + utils.SystemInfo.CurrentTimeZoneName);

            // The one-second delay gives the controls time to paint before their pixels are
            // copied; a Windows Forms timer ticks on the UI thread, so the handler may touch the
            // form.
            Timer later = new Timer { Interval = 1000 };
            later.Tick += delegate
            {
                // Stopping first makes the tick run only once.
                later.Stop();
                if (args.Length > 0)
                {
                    using (Bitmap shot = new Bitmap(form.ClientSize.Width, form.ClientSize.Height))
                    {
                        using (Graphics g = Graphics.FromImage(shot))
                        {
                            // PointToScreen maps the client origin to screen coordinates; the form
                            // must be visible and uncovered there, because the screen's pixels are
                            // what gets copied.
                            g.CopyFromScreen(form.PointToScreen(Point.Empty), Point.Empty, form.ClientSize);
                        }
                        shot.Save(args[0], ImageFormat.Png);
                    }
                }
                // The colour dialog is modal: the OK button is pressed for the user after a second.
                Timer answer = new Timer { Interval = 1000 };
                // By the time this fires, the dialog is the last open form; setting DialogResult
                // on a modal form closes it and lets GetColor return.
                answer.Tick += delegate { answer.Stop(); Application.OpenForms[Application.OpenForms.Count - 1].DialogResult = DialogResult.OK; };
                // The timer is started before GetColor blocks, and its tick is handled by the
                // dialog's own message loop.
                answer.Start();
                Console.WriteLine("012 colour dialog: " + new ColorDialog().GetColor("#ff8000", false));
                // Closing the main form ends Application.Run, and with it Main.
                form.Close();
            };
            later.Start();
        };
        Application.Run(form);
    }
}
