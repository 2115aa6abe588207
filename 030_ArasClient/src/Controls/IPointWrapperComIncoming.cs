namespace Aras.Client.Controls
{
	using System.Runtime.InteropServices;

	/// <summary>
	/// A point handed to script event handlers, such as where a control was clicked.
	/// </summary>
	[ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("94C853AF-D313-4991-8067-DF23BD3FAB62")]
	public interface IPointWrapperComIncoming
	{
		int X { get; }
		int Y { get; }
	}
}
