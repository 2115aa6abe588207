namespace Aras.Utils
{
    /// <summary>
    ///  Interface to transfer DataAdapter to any place of innovator which using such clientdata interface.
    /// </summary>
    public interface IClientData
    {
        /// <summary>
        ///  Clientdata name. Used by innovator to identify clientdata implementation.
        /// </summary>
        string Name { get; }
    }
}
