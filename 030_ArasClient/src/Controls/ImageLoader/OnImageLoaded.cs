/*
 * Two internal callback types for image loading: a bare signal and a sender-plus-arguments
 * handler.
 */
namespace Aras.Client.Controls.ImageLoader
{
	internal delegate void OnImageLoaded();

	internal delegate void OnLoadEventHandler(object sender, ImageLoadedEventArgs e);
}
