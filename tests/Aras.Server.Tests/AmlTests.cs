using System;
using System.Xml;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    public class AmlTests
    {
        private static XmlElement Item(string aml)
        {
            return XML.CreateNewXMLDocument(aml).DocumentElement;
        }

        [Fact]
        public void PropertiesReadTheIdAttributeNestedItemIdsAndNullMarks()
        {
            var item = Item("<Item type='Part' id='A1'><id>B2</id><owned_by_id><Item type='Identity' id='C3'>x</Item></owned_by_id><name is_null='1'/><d is_null='1'>t</d></Item>");
            Assert.Equal("A1", XML.GetNodeElement(item, "id"));
            Assert.Equal("C3", XML.GetNodeElement(item, "owned_by_id"));
            Assert.Null(XML.GetNodeElement(item, "missing"));
            Assert.True(XML.IsItemPropertyNullInternal(item, "name"));
            Assert.False(XML.IsItemPropertyNullInternal(item, "d"));

            var xpath = XML.EscapeXPathStringCriteria("O'Brien");
            Assert.Equal("O'Brien", item.CreateNavigator().Evaluate("string(" + xpath + ")"));
        }

        [Fact]
        public void AWhereClauseIsValidatedAndEnclosed()
        {
            var names = new Server.MessageNames();
            const string clause = "[PART].name='abc' and [PART].id in (select source_id from [Part_BOM] where related_id=@id)";
            var item = Item("<Item type='Part'/>");
            item.SetAttribute("where", clause);
            Assert.Equal(" ( " + clause + " ) /*WhereClauseHelper marker*/ ", new ItemCriteria(names, item).SqlClause);

            foreach (var injected in new[] { "1=1); drop table [user]; --", "x in (select a from openrowset('a','b','c'))" })
            {
                item.SetAttribute("where", injected);
                Assert.Throws<InvalidWhereClauseException>(() => new ItemCriteria(names, item));
            }
        }

        [Fact]
        public void IdListsBecomeOneParameterReadThroughGenerateTableOfIds()
        {
            var criteria = new ItemCriteria(new Server.MessageNames(), "id", new[] { "0123456789ABCDEF0123456789ABCDEF", "FEDCBA9876543210FEDCBA9876543210" });
            Assert.Equal("id IN (SELECT [ID] FROM   [innovator].[GenerateTableOfIDs]( @idlist ))", criteria.SqlClause);
            Assert.Equal("0123456789ABCDEF0123456789ABCDEF,FEDCBA9876543210FEDCBA9876543210", criteria.ParamValue);
            Assert.Throws<ArgumentException>(() => new ItemCriteria(new Server.MessageNames(), "id", new[] { "A", "1; drop" }));
        }
    }
}
