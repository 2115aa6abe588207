/*
 * Checks GetEventHandlerCode on a Field parsed from AML whose Field Event points at a method that
 * is not loaded. The generated code must have no func$FD1 reference and must still end with the
 * supplied default code and a newline.
 */
using Models.AML.ItemTypes;
using Models.Helpers;
using Xunit;

namespace Aras.Client.Core.Tests
{
    /// <summary>The field event code that the form views write, built from the posted form.</summary>
    public class MethodsExUtilsTests
    {
        [Fact]
        public void AFieldEventWhoseMethodIsNotLoadedAddsNoHandler()
        {
            Field field = SerializeUtils.GetItemFromAml<Field>("<Item type='Field' id='FD1'><name>n</name><Relationships>"
                + "<Item type='Field Event' id='E1'><field_event>onchange</field_event><related_id keyed_name='m'>M1</related_id></Item>"
                + "</Relationships></Item>");
            string code = MethodsExUtils.GetEventHandlerCode(field, "onchange", false, "return true;");
            Assert.DoesNotContain("func$FD1", code);
            Assert.EndsWith("return true;\n", code);
        }
    }
}
