using System.Collections.Generic;
using System.Data;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    /// <summary>
    /// The connections of the test settings point at 127.0.0.1, where no database server answers,
    /// so only a connection that is not opened comes back.
    /// </summary>
    public class DatabaseTests
    {
        [Fact]
        public void TheNoneTypeLeavesTheConnectionClosedAndUntracked()
        {
            var db = Server.NewCallContext().DB;
            db.ActiveDatabases = new Dictionary<InnovatorDatabase, int>();

            InnovatorDatabase connection = db.GetDatabaseOrThrowException(DatabaseGetType.None);

            Assert.Equal(ConnectionState.Closed, connection.ConnectionState);
            Assert.Empty(db.ActiveDatabases);
        }

        [Fact]
        public void FlagOneActivatesTheConnectionWithoutOpeningIt()
        {
            var db = Server.NewCallContext().DB;
            db.ActiveDatabases = new Dictionary<InnovatorDatabase, int>();

            InnovatorDatabase connection = db.GetDatabase(1);

            Assert.NotNull(connection);
            Assert.Equal(ConnectionState.Closed, connection.ConnectionState);
            Assert.True(db.ActiveDatabases.ContainsKey(connection));
        }
    }
}
