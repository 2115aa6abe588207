namespace Aras.Innovator
{
	/// <summary>
	/// The browser window that the client started in; InnovatorWindow takes the server's base URL
	/// from its location.
	/// </summary>
	internal class InnovatorMainWindow : InnovatorWindow
	{
		internal InnovatorMainWindow(SHDocVW.IWebBrowser2 nativeInternetExplorer)
			: base(nativeInternetExplorer)
		{
		}
	}
}
