using System.Windows.Forms;
using System.Drawing.Design;

namespace Aras.Client.Controls
{
	/// <summary>
	/// Its CELL_NUMBER is kept distinct from TimeSection's 200.
	/// </summary>
	internal class NowAsLabel : CalendarAdditionalSection
	{
		public const int CELL_NUMBER = 100;

		public NowAsLabel()
		{} //end of function NowAsLabel

	} //end of class NowAsLabel
}
