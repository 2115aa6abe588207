namespace Aras.Server.Core
{
    /// <summary>
    /// Gives the system event of each kind.
    /// </summary>
    internal interface ISystemEventController
    {
        ISystemEvent this[EventSpecificData eventSpecificData] { get; }
    }
}
