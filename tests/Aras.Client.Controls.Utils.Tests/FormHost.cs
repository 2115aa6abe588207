using System;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Tests.Shared
{
    /// <summary>
    /// Runs a test's steps on a UI thread inside a shown form, as a page hosts the controls, and
    /// rethrows what they throw.
    /// </summary>
    internal static class FormHost
    {
        internal static void Run(Action<Form> steps)
        {
            ExceptionDispatchInfo failure = null;
            Thread thread = new Thread(() =>
            {
                using (Form form = new Form())
                {
                    form.Shown += delegate
                    {
                        try
                        {
                            steps(form);
                        }
                        catch (Exception e)
                        {
                            failure = ExceptionDispatchInfo.Capture(e);
                        }
                        form.Close();
                    };
                    Application.Run(form);
                }
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            thread.Join();
            if (failure != null)
            {
                failure.Throw();
            }
        }

        /// <summary>
        /// Closes the next modal dialog that opens on this thread with the given result.
        /// </summary>
        internal static void AnswerNextDialog(Form owner, DialogResult result)
        {
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 200 };
            timer.Tick += delegate
            {
                Form dialog = Application.OpenForms[Application.OpenForms.Count - 1];
                if (dialog != owner)
                {
                    timer.Dispose();
                    dialog.DialogResult = result;
                }
            };
            timer.Start();
        }
    }
}
