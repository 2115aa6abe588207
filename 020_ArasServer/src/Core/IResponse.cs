namespace Aras.Server.Core
{
    /// <summary>
    /// The result of a request: GetResponse hands it to a caller, EmitResponse writes it to the
    /// HTTP response.
    /// </summary>
    internal interface IResponse
    {
        object GetResponse(object context);

        void EmitResponse(object context);
    }
}
