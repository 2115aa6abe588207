using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    public class CacheTests
    {
        private const string Id = "0123456789ABCDEF0123456789ABCDEF";

        [Fact]
        public void ACachedValueIsLoadedOnceUntilItsItemIsCleared()
        {
            var callContext = Server.NewCallContext();
            int loads = 0;
            Cache.GetStringValueForStringArgument load = id => { loads++; return "name of " + id; };

            Assert.Equal("name of " + Id, callContext.Cache.CacheDriverStringToString("NameById", load, Id));
            Assert.Equal("name of " + Id, Server.NewCallContext().Cache.CacheDriverStringToString("NameById", load, Id));
            Assert.Equal(1, loads);

            callContext.Cache.ClearCacheByID("test", Id);
            callContext.Cache.CacheDriverStringToString("NameById", load, Id);
            Assert.Equal(2, loads);
        }
    }
}
