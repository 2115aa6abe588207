/*
 * Checks the criteria converter in both directions. Advanced and simple search criteria are turned
 * into AML condition elements, and AML inside an Item is read back as a bracketed array of path,
 * node, criteria and condition. Advanced criteria take a separate operation, while simple ones
 * take the element and condition from a template. Malformed criteria or AML give null, XML that
 * cannot be parsed throws, and an unknown operation is logged to the temp folder and then
 * rethrown.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using Xunit;

namespace Aras.Client.Controls.Converter.Tests
{
    public class CriteriaConverterTests
    {
        private readonly CriteriaConverter converter = new CriteriaConverter();

        private static string Item(string criteria)
        {
            return "<Item type=\"Part\" action=\"get\">" + criteria + "</Item>";
        }

        /// <summary>
        /// An 'ne' operation comes out as NOT around an 'eq' condition, and 'a|b' as an OR of two
        /// 'eq' elements, yet both read back as the original criteria and operation.
        /// </summary>
        [Theory]
        [InlineData("a|b", "eq", "name", "<OR><name condition=\"eq\">a</name><name condition=\"eq\">b</name></OR>")]
        [InlineData("a*", "like", "name", "<name condition=\"like\">a*</name>")]
        [InlineData("1 and 5", "between", "cost", "<cost condition=\"between\">1 and 5</cost>")]
        [InlineData("a", "ne", "name", "<NOT><name condition=\"eq\">a</name></NOT>")]
        public void AdvancedCriteriaGoToAmlAndBack(string criteria, string operation, string node, string aml)
        {
            Assert.Equal(aml, converter.AdvancedToAml(criteria, operation, node));
            Assert.Equal("[[\"Item[@type='Part']/" + node + "\",\"" + node + "\",\"" + criteria + "\",\"" + operation + "\"] ]",
                converter.AmlToAdvanced(Item(aml)));
        }

        /// <summary>
        /// '&amp;' binds tighter than '|', so 'a | b&amp;c' nests the AND inside the OR and reads
        /// back as 'a|(b&amp;c)' without spaces; a template with no condition leaves the condition
        /// empty.
        /// </summary>
        [Theory]
        [InlineData("a*", "<name condition=\"like\"/>", "<name condition=\"like\">a*</name>", "a*", "like")]
        [InlineData(">5", "<cost/>", "<cost>&gt;5</cost>", ">5", "")]
        [InlineData("a | b&c", "<name condition=\"eq\"/>",
            "<OR><name condition=\"eq\">a</name><AND><name condition=\"eq\">b</name><name condition=\"eq\">c</name></AND></OR>", "a|(b&c)", "eq")]
        public void SimpleCriteriaGoToAmlAndBack(string criteria, string template, string aml, string back, string condition)
        {
            Assert.Equal(aml, converter.SimpleToAml(criteria, template));
            // The node is the four letters after the template's '<', which holds for both 'name'
            // and 'cost'.
            string node = template.Substring(1, 4);
            Assert.Equal("[[\"Item[@type='Part']/" + node + "\",\"" + node + "\",\"" + back + "\",\"" + condition + "\"] ]",
                converter.AmlToSimple(Item(aml)));
        }

        [Fact]
        public void AnUnknownOperationIsLoggedAndRethrown()
        {
            string log = Path.Combine(Path.GetTempPath(), "UnhandledErrors_" + DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) + ".log");
            // Only the bytes added after this length are searched, so entries from earlier runs on
            // the same day cannot satisfy the test.
            int before = File.Exists(log) ? File.ReadAllBytes(log).Length : 0;
            Assert.Throws<KeyNotFoundException>(() => converter.AdvancedToAml("a", "no-such-operation", "name"));
            byte[] after = File.ReadAllBytes(log);
            Assert.Contains("KeyNotFoundException", Encoding.UTF8.GetString(after, before, after.Length - before));
        }

        [Fact]
        public void MalformedCriteriaGiveNullAndMalformedAmlThrows()
        {
            Assert.Null(converter.AdvancedToAml("a|", "eq", "name"));
            Assert.Null(converter.SimpleToAml("(a|b", "<name/>"));
            Assert.Null(converter.AmlToAdvanced(Item("text<name>a</name>")));
            Assert.Throws<XmlException>(() => converter.AmlToAdvanced("<Item>"));
            // A rejected AML leaves nothing behind for the next conversion.
            Assert.Null(converter.AmlToSimple(Item("text<name>a</name>")));
            Assert.Equal("[[\"Item[@type='Part']/name\",\"name\",\"a\",\"\"] ]", converter.AmlToSimple(Item("<name>a</name>")));
        }
    }
}
