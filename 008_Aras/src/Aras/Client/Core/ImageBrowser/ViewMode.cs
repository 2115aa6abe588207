/*
 * Two view modes, Details and Icons; Details is the default value, being first.
 */
namespace Aras.Client.Core.ImageBrowser
{
    public enum ViewMode
    {
        Details,
        Icons
    }
}
