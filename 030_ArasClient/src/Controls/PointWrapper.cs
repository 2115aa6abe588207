/*
 * Exposes a System.Drawing.Point's coordinates to COM scripts as read-only X and Y; the struct is
 * copied when constructed, so later changes to the caller's point don't show.
 */
namespace Aras.Client.Controls
{
	using System.Drawing;
	using System.Runtime.InteropServices;

	[ComVisible(true), ClassInterface(ClassInterfaceType.None), Guid("9BCBD5E0-525D-45AA-8C2D-A49E5763DDF8")]
	public class PointWrapper : IPointWrapperComIncoming
	{
		private Point point;

		public PointWrapper(Point point)
		{
			this.point = point;
		}

		public int X
		{
			get { return point.X; }
		}

		public int Y
		{
			get { return point.Y; }
		}
	}
}
