/*
 * Builds the time row of the calendar popup. A caption, a None radio button, an unlabeled radio
 * button and an up-down time picker are laid out left to right in an inner panel, which sits
 * inside an outer panel. Checking the unlabeled button turns showTime on and enables the picker.
 * timeValue then reports the picker's value, and otherwise reports a fixed 1 January 1980.
 * Disposing releases each child control and nulls its field.
 */
using System;
using System.Text;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Design;
using System.Drawing.Drawing2D;
using CalendarRes;
using System.Globalization;

namespace Aras.Client.Controls
{
	internal class TimeSection : CalendarAdditionalSection, IDisposable
	{
		public const int CELL_NUMBER = 200;

		public RadioButton rbNone;
		public RadioButton rbTime;

		public Label label;
		public Panel panel;
		public Panel innerPanel;
		public DateTimePicker selectedTime;

		/// <summary>
		/// Mirrors rbTime.Checked through rbTime_CheckedChanged; it is still false while the
		/// constructor runs, so None starts checked and the picker starts disabled.
		/// </summary>
		public bool showTime;
		
		private int cntr;
		
		#region Main Time Section functions

		public TimeSection()
		{
			h = 20;

			this.rbNone = new RadioButton();
			this.rbTime = new RadioButton();
			this.label = new Label();
			
			// 
			// label
			// 
			this.label.Location = new Point(0, 0);
			this.label.Size = new Size(50, h);
			this.label.TabIndex = 1;
			this.label.Text = CalendarResourceManager.GetString("Time");
			this.label.Visible = true;
			this.label.TextAlign = ContentAlignment.TopLeft;
			// 
			// rbNone
			// 
			this.rbNone.Location = new Point(label.Location.X + label.Width, 0);
			this.rbNone.Size = new Size(70, h);
			this.rbNone.Text = CalendarResourceManager.GetString("None");
			this.rbNone.Checked = !showTime;			
			// 
			// rbTime
			// 
			this.rbTime.Location = new Point(rbNone.Location.X + rbNone.Size.Width, 0);
			this.rbTime.Size = new Size(20, h);
			this.rbTime.TabIndex = 2;
			this.rbTime.Text = "";
			this.rbTime.Checked = showTime;
			this.rbTime.CheckedChanged += new EventHandler(rbTime_CheckedChanged);
			// 
			// selectedTime
			// 
			this.selectedTime = new DateTimePicker();
			this.selectedTime.Location = new Point(rbTime.Location.X + rbTime.Size.Width, 0);
			this.selectedTime.Size = new Size(90, h);
			this.selectedTime.TabIndex = 3;
			this.selectedTime.Text = "";
			this.selectedTime.Enabled = false;
			this.selectedTime.ShowUpDown = true;
			this.selectedTime.Format = DateTimePickerFormat.Custom;
			this.selectedTime.Value = new DateTime(1980, 1, 1);
			// 
			// innerPanel
			// 
			this.innerPanel = new Panel();
			this.innerPanel.Location = new Point(0, 0);
			// Sum of the four widths plus 5: 50+70+20+90+5 = 235 pixels.
			this.innerPanel.Size = new Size(label.Width + rbNone.Width + rbTime.Width + selectedTime.Width + 5, h);
			// Both radio buttons share this container, so WinForms treats them as one group and
			// checking one clears the other.
			this.innerPanel.Controls.Add(this.rbNone);
			this.innerPanel.Controls.Add(this.rbTime);
			this.innerPanel.Controls.Add(this.label);
			this.innerPanel.Controls.Add(this.selectedTime);

			// 
			// panel
			// 
			this.panel = new Panel();
			this.panel.Location = new Point(0, 0);
			this.panel.Size = new Size(panel.Width, h);			
			this.panel.Controls.Add(innerPanel);

		} //end of function TimeSection

		void rbTime_CheckedChanged(object sender, EventArgs e)
		{
			this.showTime = this.rbTime.Checked;
			this.selectedTime.Enabled = this.rbTime.Checked;
		} //end of function rbTime_CheckedChanged 

		void selectedTime_SelectedItemChanged(object sender, EventArgs e)
		{
			cntr++;
			label.Text = cntr.ToString(CultureInfo.InvariantCulture.NumberFormat);
		}

		public DateTime timeValue
		{
			get
			{
				// An unchecked rbTime means no time was chosen, so a fixed 1980-01-01 is returned
				// instead of whatever the picker holds.
				if (!rbTime.Checked)
				{
					return  new DateTime(1980, 1, 1);
				}
				return selectedTime.Value;
			}
			// Writes the picker even while rbTime is unchecked; the getter returns that value only
			// once rbTime is checked.
			set
			{
				selectedTime.Value = value;
			}
		}
		#endregion


		#region Cleanup
		/// <summary>
		/// With disposing true, each child is disposed once and its field nulled, so a second call
		/// does nothing; after this, timeValue and the public fields can no longer be used.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (rbNone != null)
				{
					rbNone.Dispose();
					rbNone = null;
				}

				if (rbTime != null)
				{
					rbTime.Dispose();
					rbTime = null;
				}

				if (label != null)
				{
					label.Dispose();
					label = null;
				}

				if (selectedTime != null)
				{
					selectedTime.Dispose();
					selectedTime = null;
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

		public delegate void OnTimeChangedHandler(DateTime newTime);

	} //end of class TimeSection
}
