/*
 * User control that acts as a draggable divider: a mouse press starts a drag, moves report
 * distance along one axis, and release ends it. HorizontalOrientation selects the Y axis and the
 * north-south cursor, and otherwise the X axis and west-east cursor are used. Moves become OnDrag
 * deltas, and OnMouseUp resets the tracking state and fires OnDragFinish.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Aras.Client.Controls
{
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("81A2C69B-D424-461a-AC81-3A294B3EEE7A")]
    [ComVisible(true)]
    [ComSourceInterfaces(typeof(ISplitterComEvents))]
    public class Splitter : UserControl, ISplitterComIncoming
    {

        private delegate void OnDragDelegate(int deltaX, int deltaY);
        private event OnDragDelegate OnDrag;

        private void FireOnDrag(int deltaX, int deltaY)
        {
            // The delegate is copied before the null check, so an unsubscribe between the check
            // and the call cannot lead to a null invocation.
            OnDragDelegate handler = OnDrag;
            if (handler != null)
            {
                handler(deltaX, deltaY);
            }
        }

        private delegate void OnDragFinishDelegate();
        private event OnDragFinishDelegate OnDragFinish;

        private void FireOnDragFinish()
        {
            OnDragFinishDelegate handler = OnDragFinish;
            if (handler != null)
            {
                handler();
            }
        }

		private bool IsDragging { get; set; }

		public bool HorizontalOrientation { get; set;  }

        /// <summary>
        /// -1 means no reference point yet. The value is set on the first move after a press and
        /// reset on mouse-up.
        /// </summary>
        private int _prevX = -1;
        private int _prevY = -1;
        
        public Splitter()
        {
		    BackColor = SystemColors.Control;
        }

		protected override void OnMouseDown(MouseEventArgs e)
		{
			IsDragging = true;
			base.OnMouseDown(e);
		}

		/// <summary>
		/// Null until the second move of a drag, then true for increasing and false for decreasing
		/// coordinates.
		/// </summary>
		bool? _direction;
		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);
			Cursor = HorizontalOrientation ? Cursors.SizeNS : Cursors.SizeWE;
			if (!IsDragging)
				return;

			if (HorizontalOrientation)
			{
				// _prevY is assigned only here, so every delta is measured from the first point of
				// the drag, not from the previous move.
				if (_prevY == -1)
				{
					_prevY = e.Y;
					_direction = null;
				}
				else if (!_direction.HasValue)
				{
					_direction = e.Y > _prevY;
				}
				else
				{
					// Example: a drag starting at Y=50 with a next move to 60 sets _direction to
					// true. A move to 70 then fires OnDrag(0, 20), and a move back to 40 fires
					// nothing. A move to exactly 50 clears _direction, so the direction is chosen
					// again on the next move.
					if (_direction == (e.Y > _prevY))
						FireOnDrag(0, e.Y-_prevY);
					if (_prevY == e.Y )
						_direction = null;
				}
			}
			else
			{
				// Same steps as above on the X axis, firing OnDrag(deltaX, 0).
				if (_prevX == -1)
				{
					_prevX = e.X;
					_direction = null;
				}
				else if (!_direction.HasValue)
				{
					_direction = e.X > _prevX;
				}
				else
				{
					if (_direction == (e.X > _prevX))
						FireOnDrag(e.X-_prevX, 0);
					if (_prevX == e.X )
						_direction = null;
				}
			}
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			_prevX = -1;
			_prevY = -1;
			_direction = null;
			IsDragging = false;
            // Fires on every mouse-up, even when no move was reported.
            FireOnDragFinish();
			base.OnMouseUp(e);
		}
    }
}
