/*
 * Builds a progress dialog on SplashScreenBase's Dialog and raises the COM source event
 * OnTimeInterval on a WinForms timer, so a script can move the progress bar and change the message
 * between ticks. Ticking starts when the dialog is shown and stops in Close. CloseSplashScreen
 * calls Close either at once or from a one-shot delay timer.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Aras.Diagnostics;

namespace Aras.Client.Controls
{
    /// <summary>
    /// Splash dialog with a progress bar and a message line. While it is shown, OnTimeInterval
    /// fires every IntervalLength milliseconds, so the script behind it can move the progress on
    /// and close it; ShowSplashScreen returns when it is closed.
    /// </summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None), ComSourceInterfaces(typeof(ISplashScreenComEvents))]
    public class SplashScreen : SplashScreenBase, ISplashScreenComIncoming
    {
        private event OnTimeIntervalHandler OnTimeInterval;

        private readonly ProgressBar progressBar = new ProgressBar();
        private readonly Label messageLabel = new Label();
        private readonly Timer intervalTimer = new Timer();
        private Timer closeTimer;

        public SplashScreen()
        {
            progressBar.Dock = DockStyle.Bottom;
            messageLabel.Dock = DockStyle.Fill;
            messageLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            Dialog.Controls.Add(messageLabel);
            Dialog.Controls.Add(progressBar);
            // Ticks come every 100 ms until IntervalLength sets another period.
            intervalTimer.Interval = 100;
            intervalTimer.Tick += delegate
            {
                // The handler is copied to a local first, so a handler detached between the check
                // and the call can't turn the call into a null call.
                OnTimeIntervalHandler handler = OnTimeInterval;
                if (handler != null)
                {
                    handler();
                }
            };
            // Ticking begins only once the dialog is visible, so no script is called before the
            // dialog appears.
            Dialog.Shown += delegate { intervalTimer.Start(); };
        }

        public int IntervalLength
        {
            get { return intervalTimer.Interval; }
            set { intervalTimer.Interval = value; }
        }

        public int MaximumProgressValue
        {
            get { return progressBar.Maximum; }
            set { progressBar.Maximum = value; }
        }

        public int CurrentProgressValue
        {
            get { return progressBar.Value; }
            // ProgressBar throws ArgumentOutOfRangeException for a value outside Minimum..Maximum,
            // so set MaximumProgressValue before raising this.
            set { progressBar.Value = value; }
        }

        public void SetSubscriptionMessage(string message)
        {
            messageLabel.Text = message;
        }

        /// <summary>
        /// Closes the dialog now, or dueTime milliseconds later when a time is given.
        /// </summary>
        public void CloseSplashScreen([Optional] object dueTime)
        {
            try
            {
                // An omitted COM argument arrives as Missing, and it and null both mean close now.
                // Other values go through Convert, so 1500 and "1500" both give 1500 ms.
                int delay = dueTime == null || dueTime is Missing ? 0 : Convert.ToInt32(dueTime, CultureInfo.InvariantCulture);
                if (delay <= 0)
                {
                    Close();
                    return;
                }
                // Each delayed call gets a new timer. The field holds it so that Dispose can
                // release the latest one.
                closeTimer = new Timer();
                closeTimer.Interval = delay;
                closeTimer.Tick += delegate
                {
                    // The timer is stopped before closing so it fires once: a delay of 1500 gives
                    // a single Close about 1.5 s later.
                    closeTimer.Stop();
                    Close();
                };
                closeTimer.Start();
            }
            catch (Exception ex)
            {
                // The exception is logged, then rethrown so the calling script still gets the
                // error.
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        private void Close()
        {
            // The timer is stopped first, so no further OnTimeInterval ticks reach a script once
            // the dialog closes.
            intervalTimer.Stop();
            base.CloseSplashScreen();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                intervalTimer.Dispose();
                if (closeTimer != null)
                {
                    closeTimer.Dispose();
                }
            }
            base.Dispose(disposing);
        }
    }
}
