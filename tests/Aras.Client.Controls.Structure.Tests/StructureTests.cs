/*
 * Builds a StructureContainer from Item XML on a shown form, edits it, and checks the structure
 * XML it writes and reads back. Each subclass fixes the DocumentBase that relative addresses
 * resolve against: one points at a local listener, the other at a temporary folder. A saved
 * structure can come from a 'javascript:' address holding the XML itself, or from a file name.
 * Both setups find that file one level above the cbin base.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class StructureTests
    {
        /// <summary>
        /// P4 is not marked loaded, so it gets a placeholder child; P2 is loaded but disabled.
        /// </summary>
        private const string Tree = "<Item id='P1' type='Part'><keyed_name>Bike</keyed_name><relatedItems>"
            + "<Item id='P3' loaded='1'><keyed_name>Wheel</keyed_name></Item>"
            + "<Item id='P2' loaded='1' enabled='0'><keyed_name>Frame</keyed_name></Item>"
            + "<Item id='P4'><keyed_name>Brake</keyed_name></Item></relatedItems></Item>";

        /// <summary>
        /// The control as a page loads it, from the cbin folder of the client application, here
        /// served by a local listener that has the saved structure and no images.
        /// </summary>
        private sealed class ServedStructure : StructureContainer
        {
            /// <summary>
            /// Static because the container is created inside WithTree; it is set before the form
            /// is shown.
            /// </summary>
            internal static string Site;

            public override Uri DocumentBase
            {
                get { return new Uri(Site + "Client/cbin/"); }
            }
        }

        /// <summary>The control installed in a folder, its icons and saved structures beside it.</summary>
        private sealed class FolderStructure : StructureContainer
        {
            internal static string Folder;

            public override Uri DocumentBase
            {
                get { return new Uri(Path.Combine(Folder, "cbin") + "/"); }
            }
        }

        /// <summary>
        /// The listener reads this when a request arrives, so a test can set it just before calling
        /// Load.
        /// </summary>
        private static string saved;

        private static void WithTree(Action<StructureContainer> steps)
        {
            using (LocalServer server = new LocalServer(context =>
            {
                // Every other path answers 404, so only saved.xml can be loaded from the listener.
                if (context.Request.Url.AbsolutePath != "/Client/saved.xml")
                {
                    context.Response.StatusCode = 404;
                    return;
                }
                byte[] body = Encoding.UTF8.GetBytes(saved);
                context.Response.OutputStream.Write(body, 0, body.Length);
            }))
            {
                ServedStructure.Site = server.BaseUrl;
                FormHost.Run(form =>
                {
                    StructureContainer structure = new ServedStructure();
                    form.Controls.Add(structure);
                    structure.InitXML(Tree);
                    steps(structure);
                });
            }
        }

        [Fact]
        public void ATreeLoadedFromItemsIsEditedAndWrittenOut()
        {
            WithTree(structure =>
            {
                IStructureItemComIncoming root = structure.GetRootItem();
                Assert.Equal("Bike", root.GetLabel());
                Assert.Equal("Part", root.GetUserdata("itemTypeName"));
                // The id is given in lowercase and still finds P2.
                Assert.False(structure.GetItem("p2").GetEnabled());
                Assert.Equal("Loading ...", structure.GetItem("P4").GetChildItem().GetLabel());
                structure.GetItem("P4").Remove();
                root.Sort(SortType.Ascending);
                structure.GetItem("P3").Remove();
                root.AddChildItem("Seat");
                // After Brake and Wheel are removed and Seat is appended, the root keeps Frame and
                // then Seat, written with newline breaks and with enabled as 1 or 0.
                Assert.Equal("<structure>\n<item label=\"Bike\" enabled=\"1\">\n<item label=\"Frame\" enabled=\"0\" />"
                    + "\n<item label=\"Seat\" enabled=\"1\" />\n</item>\n</structure>", structure.GetStructure());
            });
        }

        [Fact]
        public void AWrittenStructureLoadsAgainFromScriptOrItsAddress()
        {
            WithTree(structure =>
            {
                string written = structure.GetStructure();
                // A 'javascript:' address carries the structure XML itself, so loading it must
                // reproduce the same output.
                structure.Load("javascript:" + written);
                Assert.Equal(written, structure.GetStructure());
                structure.GetRootItem().AddChildItem("Bell");
                // The listener serves this text, so the saved file holds Bell as well.
                saved = structure.GetStructure();
                // Clearing first shows that the second load comes from the listener, not from what
                // was already shown.
                structure.Clear();
                structure.Load("saved.xml");
                Assert.Equal(saved, structure.GetStructure());
            });
        }

        [Fact]
        public void ALabelWithMarkupCharactersIsWrittenAsXml()
        {
            WithTree(structure =>
            {
                structure.GetRootItem().AddChildItem("Nuts & <Bolts>");
                string written = structure.GetStructure();
                // The ampersand and angle brackets in a label are escaped as entities and come
                // back unescaped on loading.
                Assert.Contains("label=\"Nuts &amp; &lt;Bolts&gt;\"", written);
                structure.Load("javascript:" + written);
                Assert.Equal(written, structure.GetStructure());
            });
        }

        [Fact]
        public void AStructureInAFolderTakesItsIconsAndSavedStructureFromThere()
        {
            // A fresh folder is made for each run, with images and saved.xml placed beside cbin
            // rather than inside it.
            FolderStructure.Folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(FolderStructure.Folder, "images"));
            using (Bitmap icon = new Bitmap(5, 4))
                icon.Save(Path.Combine(FolderStructure.Folder, "images", "part.png"), ImageFormat.Png);
            File.WriteAllText(Path.Combine(FolderStructure.Folder, "saved.xml"), "<structure><item label=\"Bell\" enabled=\"1\" /></structure>");
            FormHost.Run(form =>
            {
                StructureContainer structure = new FolderStructure();
                form.Controls.Add(structure);
                structure.InitXML("<Item id='P1' type='Part'><keyed_name>Bike</keyed_name><icon>../images/part.png</icon></Item>");
                // The icon path is relative to cbin, so '../images' reaches the images folder next
                // to it; the 5 by 4 size shows that the file itself was read.
                using (Image icon = structure.GetImage("../images/part.png"))
                    Assert.Equal(new Size(5, 4), icon.Size);
                // The same file name that the listener setup finds under Client is found here in
                // the folder above cbin.
                structure.Load("saved.xml");
                Assert.Equal("<structure>\n<item label=\"Bell\" enabled=\"1\" />\n</structure>", structure.GetStructure());
            });
            Directory.Delete(FolderStructure.Folder, true);
        }
    }
}
