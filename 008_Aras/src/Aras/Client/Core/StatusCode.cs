/*
 * Result codes from StoreToVersionFile: Success, a failed signature check, or an IOException while
 * writing.
 */
namespace Aras.Client.Core
{
    public enum StatusCode
    {
        Success,
        VerificationFails,
        IOFailure
    }
}
