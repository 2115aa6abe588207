namespace Aras.Server.Core
{
    /// <summary>
    /// Values kept for the length of one request (CallContext.RequestState).
    /// </summary>
    public interface IContextState
    {
        void Add(object key, object value);

        void Remove(object key);

        void Clear();

        object this[object key] { get; set; }

        int Count { get; }

        bool Contains(object key);
    }
}
