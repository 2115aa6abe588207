/*
 * Base for database commands that run either as a query returning a data set or as an update
 * returning an int. Parameters starts as an empty collection, and the SQL Server subclass reads
 * its values from it.
 */
namespace Aras.Server.Core
{
    using System;

    internal abstract class InnovatorDBCommand : IDisposable
    {
        internal InnovatorDBCommandParameterCollection Parameters = new InnovatorDBCommandParameterCollection();
        internal abstract InnovatorDataSet ExecuteReader();
        internal abstract int ExecuteUpdater();

        protected virtual void Dispose(bool disposing)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
