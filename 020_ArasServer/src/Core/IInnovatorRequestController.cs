namespace Aras.Server.Core
{
    /// <summary>
    /// Handles one request and gives its response.
    /// </summary>
    internal interface IInnovatorRequestController
    {
        IResponse ProcessRequest();
    }
}
