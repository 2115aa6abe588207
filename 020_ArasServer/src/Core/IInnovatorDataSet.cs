namespace Aras.Server.Core
{
    /// <summary>
    /// A forward cursor over the rows of a query result.
    /// </summary>
    internal interface IInnovatorDataSet
    {
        object this[int index] { get; }

        object this[string index] { get; }

        object this[int index, object ifNullValue] { get; }

        object this[string index, object ifNullValue] { get; }

        bool Eof { get; }

        void MoveNext();

        void MoveFirst();

        int RowsNumber { get; }
    }
}
