/*
 * Checks QueryConverter.FromAmlToCaml, which turns the conditions of an AML Item into a CAML Where
 * element. The converter is built once from an SPDocumentLibraryDefinition. Its SPField
 * relationships map the properties name, modified_on and sp_guid to FileLeafRef, Modified and
 * GUID, each with its CAML type. Field builds the expected CAML for one comparison, and each test
 * compares the whole output string.
 */
using System;
using System.Xml;
using Aras.Tools;
using Xunit;

namespace Aras.Tools.SharePoint.Tests
{
    public class QueryConverterTests
    {
        private static readonly QueryConverter Converter = new QueryConverter(Load(
            "<Item type='SPDocumentLibraryDefinition'><Relationships>"
            + "<Item type='SPField'><property_name>name</property_name><sp_field_name>FileLeafRef</sp_field_name><sp_field_type>File</sp_field_type></Item>"
            + "<Item type='SPField'><property_name>modified_on</property_name><sp_field_name>Modified</sp_field_name><sp_field_type>DateTime</sp_field_type></Item>"
            + "<Item type='SPField'><property_name>sp_guid</property_name><sp_field_name>GUID</sp_field_name><sp_field_type>Guid</sp_field_type></Item>"
            + "</Relationships></Item>"));

        private static XmlElement Load(string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            return doc.DocumentElement;
        }

        private static string Field(string op, string name, string type, string value, string extra = "")
        {
            // For example, Field("Eq", "GUID", "Guid", "G1") gives <Eq><FieldRef Name="GUID"
            // /><Value Type="Guid">G1</Value></Eq>. extra is placed as attribute text inside the
            // Value tag.
            return $"<{op}><FieldRef Name=\"{name}\" /><Value Type=\"{type}\"{extra}>{value}</Value></{op}>";
        }

        [Fact]
        public void ConvertsAndOrAndLikeConditions()
        {
            // Top-level conditions are joined by And; locked_by_id is dropped; id maps to sp_guid.
            XmlDocument caml = Converter.FromAmlToCaml(Load(
                "<Item type='Doc' action='get'><or><name condition='like'>Spec*</name><name condition='like'>*draft*</name>"
                + "<name condition='like'>A*b*</name></or><modified_on condition='gt'>2024-01-01</modified_on>"
                + "<locked_by_id>x</locked_by_id><id>G1</id></Item>"));
            // Like patterns: 'Spec*' becomes BeginsWith Spec, '*draft*' becomes Contains draft,
            // and 'A*b*' becomes an And of BeginsWith A and Contains b. The date-only 2024-01-01
            // gains T00:00:00Z.
            Assert.Equal("<Where><And><Or>"
                + Field("BeginsWith", "FileLeafRef", "File", "Spec") + Field("Contains", "FileLeafRef", "File", "draft")
                + "<And>" + Field("BeginsWith", "FileLeafRef", "File", "A") + Field("Contains", "FileLeafRef", "File", "b") + "</And>"
                + "</Or>" + Field("Gt", "Modified", "DateTime", "2024-01-01T00:00:00Z") + Field("Eq", "GUID", "Guid", "G1")
                + "</And></Where>", caml.OuterXml);
        }

        [Fact]
        public void NegatesAndSplitsRangesAndRefusesNotLike()
        {
            XmlDocument caml = Converter.FromAmlToCaml(Load(
                "<Item><and><modified_on condition='between'>2024-01-01 and 2024-02-01T10:00:00</modified_on><not><name>x</name></not></and></Item>"));
            // "X and Y" under between splits into Geq X and Leq Y inside an And. The upper value
            // already has a time, so it stays as given and gets IncludeTimeValue="TRUE". The
            // date-only lower value gets T00:00:00Z. A plain equality under not becomes Neq.
            Assert.Equal("<Where><And><And>" + Field("Geq", "Modified", "DateTime", "2024-01-01T00:00:00Z")
                + Field("Leq", "Modified", "DateTime", "2024-02-01T10:00:00", " IncludeTimeValue=\"TRUE\"") + "</And>"
                + Field("Neq", "FileLeafRef", "File", "x") + "</And></Where>", caml.OuterXml);
            // A like condition under not has no CAML form in the converter and raises
            // FormatException.
            Assert.Throws<FormatException>(() => Converter.FromAmlToCaml(Load("<Item><not><name condition='like'>Spec*</name></not></Item>")));
            // An Item with no conditions yields null, not an empty Where.
            Assert.Null(Converter.FromAmlToCaml(Load("<Item/>")));
        }

        [Fact]
        public void ConvertsNotBetweenIsNotAndNullDates()
        {
            XmlDocument caml = Converter.FromAmlToCaml(Load(
                "<Item><name condition='not between'>A and M</name><not><name condition='is'>null</name></not>"
                + "<modified_on condition='is null'></modified_on></Item>"));
            // "A and M" under not between becomes an Or of Lt A and Gt M. An is null under not
            // becomes IsNotNull with an empty Value. An empty is null date becomes IsNull with
            // <Now /> as its value.
            Assert.Equal("<Where><And><Or>" + Field("Lt", "FileLeafRef", "File", "A") + Field("Gt", "FileLeafRef", "File", "M") + "</Or>"
                + "<IsNotNull><FieldRef Name=\"FileLeafRef\" /><Value Type=\"File\" /></IsNotNull>"
                + Field("IsNull", "Modified", "DateTime", "<Now />") + "</And></Where>", caml.OuterXml);
        }
    }
}
