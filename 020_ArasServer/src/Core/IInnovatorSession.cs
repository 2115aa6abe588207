namespace Aras.Server.Core
{
    /// <summary>
    /// The session of the current user.
    /// </summary>
    internal interface IInnovatorSession
    {
        object this[string key] { get; set; }

        string SessionID { get; }

        string ArasSessionId { get; set; }

        void Abandon();
    }
}
