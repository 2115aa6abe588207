using System;
using System.Text;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class StructureTests
    {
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
            internal static string Site;

            public override Uri DocumentBase
            {
                get { return new Uri(Site + "Client/cbin/"); }
            }
        }

        private static string saved;

        private static void WithTree(Action<StructureContainer> steps)
        {
            using (LocalServer server = new LocalServer(context =>
            {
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
                Assert.False(structure.GetItem("p2").GetEnabled());
                Assert.Equal("Loading ...", structure.GetItem("P4").GetChildItem().GetLabel());
                structure.GetItem("P4").Remove();
                root.Sort(SortType.Ascending);
                structure.GetItem("P3").Remove();
                root.AddChildItem("Seat");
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
                structure.Load("javascript:" + written);
                Assert.Equal(written, structure.GetStructure());
                structure.GetRootItem().AddChildItem("Bell");
                saved = structure.GetStructure();
                structure.Clear();
                structure.Load("saved.xml");
                Assert.Equal(saved, structure.GetStructure());
            });
        }
    }
}
