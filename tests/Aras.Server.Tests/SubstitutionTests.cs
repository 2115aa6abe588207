/*
 * Checks that Transformation.Substitution puts the session's arasUSER value in place of $[USER].
 * The '&' in the name and the literal '<b>' both come out as written, not as XML entities.
 */
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    public class SubstitutionTests
    {
        [Fact]
        public void ALoginNameWithAnAmpersandIsSubstitutedAsItIs()
        {
            var context = Server.NewHttpContext();
            context.Session["arasUSER"] = "Smith & Sons";
            var item = XML.CreateNewXMLDocument("<AML/>").DocumentElement;
            Assert.Equal("By Smith & Sons <b>", new CallContext(context).Transformation.Substitution("By $[USER] <b>", true, "AML", item));
        }
    }
}
