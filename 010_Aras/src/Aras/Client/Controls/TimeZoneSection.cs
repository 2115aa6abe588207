/*
 * Builds the time-zone row of the calendar popup. A caption and the Corporate and Local radio
 * buttons are placed left to right in an inner panel, which an outer panel wraps. Local starts
 * checked, and isLocalChecked reads or sets that button directly. Disposing releases each child
 * control and nulls its field.
 */
using System;
using System.Text;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Design;
using System.Drawing.Drawing2D;
using CalendarRes;

namespace Aras.Client.Controls
{
	internal class TimeZoneSection : CalendarAdditionalSection, IDisposable
	{
		public RadioButton rbCorporate;
		public RadioButton rbLocal;

		public Label label;
		public Panel panel;
		public Panel innerPanel;
		

		#region Main Time Section functions

		public TimeZoneSection()
		{
			h = 20;

			this.rbCorporate = new RadioButton();
			this.rbLocal = new RadioButton();
			this.label = new Label();
			// 
			// label
			// 
			this.label.Location = new Point(0, 0);
			this.label.Size = new Size(85, h);
			this.label.TabIndex = 1;
			this.label.Text = CalendarResourceManager.GetString("TimeZone");
			this.label.Visible = true;
			this.label.TextAlign = ContentAlignment.TopLeft;
			// 
			// rbCorporate
			// 
			this.rbCorporate.Location = new Point(label.Location.X + label.Width, 0);
			this.rbCorporate.Size = new Size(90, h);
			this.rbCorporate.Text = CalendarResourceManager.GetString("Corporate");
			this.rbCorporate.Checked = false;			
			// 
			// rbLocal
			// 
			this.rbLocal.Location = new Point(rbCorporate.Location.X + rbCorporate.Size.Width, 0);
			this.rbLocal.Size = new Size(80, h);
			this.rbLocal.TabIndex = 2;
			this.rbLocal.Text = CalendarResourceManager.GetString("Local");
			this.rbLocal.Checked = true;
			// 
			// innerPanel
			// 
			this.innerPanel = new Panel();
			this.innerPanel.Location = new Point(0, 0);
			// 85+90+80+5 = 260 pixels; both buttons sit in this one container, so they form a
			// single exclusive group.
			this.innerPanel.Size = new Size(label.Width + rbCorporate.Width + rbLocal.Width + 5, h);
			this.innerPanel.Controls.Add(this.rbCorporate);
			this.innerPanel.Controls.Add(this.rbLocal);
			this.innerPanel.Controls.Add(this.label);
			// 
			// panel
			// 
			this.panel = new Panel();
			this.panel.Location = new Point(0, 0);
			this.panel.Size = new Size(panel.Width, h);			
			this.panel.Controls.Add(innerPanel);

		} //end of function TimeZoneSection

		public bool isLocalChecked
		{
			get
			{
				return this.rbLocal.Checked;
			}
			// Setting true unchecks rbCorporate through the group; setting false only clears
			// rbLocal and leaves rbCorporate as it was.
			set
			{
				this.rbLocal.Checked = value;
			}
		}
		#endregion


		#region Cleanup
		/// <summary>
		/// Nulls each field after disposing it, so a second call skips everything; isLocalChecked
		/// cannot be used afterwards.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (rbCorporate != null)
				{
					rbCorporate.Dispose();
					rbCorporate = null;
				}

				if (rbLocal != null)
				{
					rbLocal.Dispose();
					rbLocal = null;
				}

				if (label != null)
				{
					label.Dispose();
					label = null;
				}

				if (panel != null)
				{
					panel.Dispose();
					panel = null;
				}

				if (innerPanel != null)
				{
					innerPanel.Dispose();
					innerPanel = null;
				}
			} //end of if (disposing)
		} //end of function Dispose

		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		} //end of function "Dispose"
		#endregion


	} //end of class TimeZoneSection
}
