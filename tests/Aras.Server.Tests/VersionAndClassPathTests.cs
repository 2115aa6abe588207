/*
 * Calls private members of two server classes through reflection. The first test passes
 * VersionItemProxy.OrderVersionItemsProperties one row and an idlist ItemCriteria, then checks
 * which rows come back. The second builds an ItemTypeClassStructureUpdateHandler without a
 * constructor and sets the fields its methods read. It records a rename in the class tree and asks
 * how paths map afterwards.
 */
using System.Collections;
using System.Collections.Specialized;
using System.Reflection;
using System.Runtime.Serialization;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    public class VersionAndClassPathTests
    {
        /// <summary>
        /// Includes Static because OrderVersionItemsProperties is invoked with a null target, and
        /// Instance for the handler's fields and methods.
        /// </summary>
        private const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        [Fact]
        public void VersioningAnIdlistLeavesOutAnIdThatMatchedNoRow()
        {
            var row = new ListDictionary { { "id", "0123456789ABCDEF0123456789ABCDEF" } };
            // The idlist names two ids, but only the second has a row; the result must hold that
            // one row, with nothing in place of the first id.
            var criteria = new ItemCriteria(new Server.MessageNames(), "[ID]", new[] { "FEDCBA9876543210FEDCBA9876543210", "0123456789ABCDEF0123456789ABCDEF" });
            var order = typeof(VersionItemProxy).GetMethod("OrderVersionItemsProperties", Private);
            var rows = (ListDictionary[])order.Invoke(null, new object[] { new[] { row }, criteria });
            Assert.Equal(new[] { row }, rows);
        }

        [Fact]
        public void RenamingASubclassLeavesRowsOfItsParentClassAlone()
        {
            var type = typeof(ItemTypeClassStructureUpdateHandler);
            // No constructor runs, so oldClassStructureXML, xpathNameStack and listOfChanges are
            // each set below before BuildListOfChanges is called.
            var handler = FormatterServices.GetUninitializedObject(type);
            type.GetField("oldClassStructureXML", Private).SetValue(handler, "<class id='0'><class id='1' name='A'><class id='2' name='B'/></class></class>");
            type.GetField("xpathNameStack", Private).SetValue(handler, new System.Collections.Generic.Stack<string>());
            var changes = type.GetField("listOfChanges", Private);
            changes.SetValue(handler, System.Activator.CreateInstance(changes.FieldType));
            // Old tree: A holds B (id 2). The new tree keeps id 2 under A but names it C, a rename
            // of the subclass only.
            type.GetMethod("BuildListOfChanges", Private).Invoke(handler, new object[] { "<class id='0'><class id='1' name='A'><class id='2' name='C'/></class></class>" });
            var pathFor = type.GetMethod("GetPathForUpdate", Private);
            // The renamed path A/B maps to A/C, while the unchanged parent path A maps to the
            // empty string.
            Assert.Equal("A/C", pathFor.Invoke(handler, new object[] { "A/B" }));
            Assert.Equal("", pathFor.Invoke(handler, new object[] { "A" }));
        }
    }
}
