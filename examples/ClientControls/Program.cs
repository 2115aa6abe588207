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

static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        Form form = new Form { Text = "Client controls", ClientSize = new Size(480, 240), StartPosition = FormStartPosition.Manual, Location = new Point(20, 20) };
        SimpleTabbar tabs = new SimpleTabbar { Dock = DockStyle.Fill };
        Splitter splitter = new Splitter { Dock = DockStyle.Left, Width = 6 };
        IEHostTestControl.Control hostTest = new IEHostTestControl.Control { Dock = DockStyle.Left, Width = 60, BackColor = Color.LightSteelBlue };
        MainMenu menu = new MainMenu { XML = "menu.xml", Dock = DockStyle.Top, Height = 26 };
        form.Controls.AddRange(new Control[] { tabs, splitter, hostTest, menu });
        menu.OnSelect += item => Console.WriteLine("021 menu: selected " + item.GetId());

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
            Console.WriteLine("024 structure: " + structure.GetStructure().Replace("\n", ""));
            VaultApplet vault = new VaultApplet { Visible = false };
            form.Controls.Add(vault);
            Console.WriteLine("031 vault: menu.xml has " + vault.GetFileSize(Application.StartupPath + "/menu.xml") + " bytes, MD5 " + vault.GetFileChecksum(Application.StartupPath + "/menu.xml"));
            Utils utils = new Utils();
            Console.WriteLine("030 utils: 1.234,5 is a de-DE number: " + utils.IsValueNumber("1.234,5", "de-DE") + ", time zone " + utils.SystemInfo.CurrentTimeZoneName);

            Timer later = new Timer { Interval = 1000 };
            later.Tick += delegate
            {
                later.Stop();
                if (args.Length > 0)
                {
                    using (Bitmap shot = new Bitmap(form.ClientSize.Width, form.ClientSize.Height))
                    {
                        using (Graphics g = Graphics.FromImage(shot))
                        {
                            g.CopyFromScreen(form.PointToScreen(Point.Empty), Point.Empty, form.ClientSize);
                        }
                        shot.Save(args[0], ImageFormat.Png);
                    }
                }
                // The colour dialog is modal: the OK button is pressed for the user after a second.
                Timer answer = new Timer { Interval = 1000 };
                answer.Tick += delegate { answer.Stop(); Application.OpenForms[Application.OpenForms.Count - 1].DialogResult = DialogResult.OK; };
                answer.Start();
                Console.WriteLine("012 colour dialog: " + new ColorDialog().GetColor("#ff8000", false));
                form.Close();
            };
            later.Start();
        };
        Application.Run(form);
    }
}
