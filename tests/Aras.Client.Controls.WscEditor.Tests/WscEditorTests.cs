/*
 * Checks the error list panel that shows validation results per item type and property, and
 * ItemTypeInfo's property listing for a relationship type. The panel tests load result XML into an
 * errorListPanelMngr on a hosted form and query it by type and property. The last test points the
 * IOM factory at MetadataServer, whose answers decide which properties ItemTypeInfo sees.
 */
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using Aras.Client.Controls.error_list;
using Aras.IOM;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class WscEditorTests
    {
        /// <summary>
        /// Part has one error of its own and one on cost, and Document has one only on title. The
        /// assertions read code 0 as NotExists, 1 as DifferentType and 2 as DifferentDataSource.
        /// </summary>
        private const string ValidationResult =
            "<Result>" +
            "<type name='Part'><error code='1' expected='Item' current='String'/>" +
            "<property name='cost'><error code='2' expected='' current='Currency'/></property></type>" +
            "<type name='Document'><property name='title'><error code='0'/></property></type>" +
            "</Result>";

        [Fact]
        public void TheErrorListShowsTheErrorsOfATypeAndOfItsProperties()
        {
            FormHost.Run(form =>
            {
                errorListPanelMngr errors = new errorListPanelMngr { Dock = DockStyle.Fill };
                form.Controls.Add(errors);
                errors.LoadXML(ValidationResult);
                // The code column shows the code's image (the icons that 030 holds).
                DataGridView grid = errors.Controls.OfType<DataGridView>().Single();
                // The third cell of the first row formats to an image, not text.
                Assert.IsAssignableFrom<System.Drawing.Image>(grid.Rows[0].Cells[2].FormattedValue);
                // A type's errors include those of its properties: Part yields its own code 1,
                // then cost's code 2.
                Assert.Equal(new[] { ErrorCode.DifferentType, ErrorCode.DifferentDataSource }, errors.GetTypeErrors("Part"));
                Assert.Equal(new[] { ErrorCode.DifferentDataSource }, errors.GetPropertyErrors("Part", "cost"));
                Assert.Equal(new[] { ErrorCode.NotExists }, errors.GetPropertyErrors("Document", "title"));
                // A property with no entry gives an empty result, not null.
                Assert.Empty(errors.GetPropertyErrors("Part", "name"));
                // Clear empties the panel, so later queries find nothing.
                errors.Clear();
                Assert.Empty(errors.GetTypeErrors("Part"));
            });
        }

        [Fact]
        public void TheErrorListPassesOverWhatNamesNoErrorOfAType()
        {
            FormHost.Run(form =>
            {
                errorListPanelMngr errors = new errorListPanelMngr { Dock = DockStyle.Fill };
                form.Controls.Add(errors);
                // An error outside any type, and a property without errors.
                errors.LoadXML("<Result><error code='1'/><type name='Part'><property name='name'/><property name='cost'><error code='2'/></property></type></Result>");
                // The error outside any type is passed over and the property without errors adds
                // nothing, so Part shows only cost's code.
                Assert.Equal(new[] { ErrorCode.DifferentDataSource }, errors.GetTypeErrors("Part"));
                // Loading again replaces the earlier result rather than adding to it.
                errors.LoadXML("<Result/>");
                Assert.Empty(errors.GetTypeErrors("Part"));
                // A double click on a column header, which is no row.
                typeof(errorListPanelMngr).GetMethod("dataGridView_error_list_CellDoubleClick", BindingFlags.NonPublic | BindingFlags.Instance)
                    .Invoke(errors, new object[] { null, new DataGridViewCellEventArgs(0, -1) });
            });
        }

        /// <summary>Answers item type queries: the relationship flag, or the type's properties.</summary>
        private sealed class MetadataServer : IServerConnection
        {
            public void CallAction(string actionName, XmlDocument inDom, XmlDocument outDom)
            {
                // The request's select attribute decides the answer: is_relationship gets the flag
                // set to 1, and anything else gets five string properties under Relationships.
                string result = inDom.DocumentElement.GetAttribute("select") == "is_relationship"
                    ? "<Item type='ItemType'><is_relationship>1</is_relationship></Item>"
                    : "<Item type='ItemType'><Relationships>" +
                      string.Concat(new[] { "source_id", "related_id", "quantity", "sort_order", "note" }.Select(name =>
                          "<Item type='Property'><name>" + name + "</name><data_type>string</data_type></Item>")) +
                      "</Relationships></Item>";
                // Results are wrapped in the Body of a SOAP envelope, the shape the IOM reads from
                // outDom.
                outDom.LoadXml("<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body><Result>" + result + "</Result></SOAP-ENV:Body></SOAP-ENV:Envelope>");
            }

            public string getUserID() { return ""; }
            public string GetDatabaseName() { return ""; }
            public string GetValidateUserXmlResult() { return ""; }
            public string getFileUrl(string fileId, UrlType type) { return ""; }
            public void DownloadFile(Item fileItem, string fileName, bool overwrite) { }
        }

        [Fact]
        public void ARelationshipTypeListsItsPropertiesWithoutSourceId()
        {
            // Init runs before ItemTypeInfo is created so that its queries reach MetadataServer.
            MyIomFactory.Init(new MetadataServer());
            ItemTypeInfo type = new ItemTypeInfo("Part BOM");
            // source_id appears in neither list for a relationship type; quantity and note count
            // as non-system, while related_id and sort_order count as system.
            Assert.Equal(new[] { "quantity", "note" }, type.GetItemTypeProperties(PropTypeFilter.NonSystem).Select(p => p.Name));
            Assert.Equal(new[] { "related_id", "sort_order" }, type.GetItemTypeProperties(PropTypeFilter.System).Select(p => p.Name));
        }
    }
}
