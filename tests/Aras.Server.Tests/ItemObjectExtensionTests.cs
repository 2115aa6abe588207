/*
 * Checks that the IsUnknown and IsNullable extensions accept a lambda reading a value-typed
 * property. Part declares one int property, Quantity, through a PropertyDefinition and reads it
 * with Property<int>.
 */
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Extensions;
using Aras.Server.Core.ObjectModel.Generic;
using Xunit;

namespace Aras.Server.Tests
{
    public class ItemObjectExtensionTests
    {
        private sealed class Part : ItemObject
        {
            public Part() : base(new IPropertyDefinition[] { new PropertyDefinition<int>("Quantity", false) })
            {
            }

            public int Quantity
            {
                get { return Property<int>("Quantity").Value; }
            }
        }

        [Fact]
        public void AValueTypedPropertyIsNamedByItsLambda()
        {
            var part = new Part();

            // A new Part has had no Quantity set, so it is expected to be unknown, and IsNullable
            // answers false for this int definition.
            Assert.True(part.IsUnknown(p => p.Quantity));
            Assert.False(part.IsNullable(p => p.Quantity));
        }
    }
}
