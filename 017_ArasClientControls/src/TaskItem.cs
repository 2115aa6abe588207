/*
 * Pairs a chart Task with a screen rectangle: setPoint fixes the top-left corner, then setSize
 * takes an inclusive bottom-right corner, so setPoint must come first.
 */
using System.Drawing;

namespace Aras.Client.Controls
{
	internal class TaskItem
	{
        internal virtual Task Task
        {
		    get  
            {
			    return task;
		    }
	    }

	    internal virtual Point Location
	    {
		    get 
            {
			    return new Point(x, y);
		    }
	    }

	    internal virtual Rectangle Bounds
	    {
		    get 
            {
			    return new Rectangle(x, y, width, height);
		    }
	    }

		internal TaskItem(Task t)
		{
			this.task = t;
			this.x = this.y = 0;
			this.width = this.height = 0;
		}

		internal virtual void setPoint(int x, int y)
		{
			this.x = x;
			this.y = y;
		}

		internal virtual void setSize(int x, int y)
		{
			// Both corners count, so a corner at (10,20) with setSize(19,29) gives a width and
			// height of 10.
			this.height = y - this.y + 1;
			this.width = x - this.x + 1;
		}

		internal virtual Size getSize()
		{
			return new Size(this.width, this.height);
		}

		private Task task;

		private int x;

		private int y;

		private int width;

		private int height;
	}
}
