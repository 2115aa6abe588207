/*
 * Holds the position, size and parent control shared by calendar add-on sections.
 */
using System.Windows.Forms;

namespace Aras.Client.Controls
{
	internal class CalendarAdditionalSection
	{
		public int x = -1;
		public int y = -1;
		public int w;
		public int h;
		public Control parent = null;
	} //end of class CalendarAdditionalSection
}
