/*
 * Base for splash screens shown as a borderless, manually positioned form that stays out of the
 * taskbar. The constructor creates the dialog, which is then shown modally and positioned by
 * SetBounds. Either CloseSplashScreen or Dispose releases it, and both set it to null.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Aras.Client.Controls
{
	[ComVisibleAttribute(true)]
	public abstract class SplashScreenBase : IDisposable
	{
		protected SplashScreenBase()
		{
			Dialog = new SplashDialog();    
		}

		protected SplashDialog Dialog
		{ get; set; }

	    public virtual void ShowSplashScreen()
        {
            try
            {
                // ShowDialog is modal, so this call returns only after the dialog is closed.
                Dialog.ShowDialog();
            }
            catch (Exception ex)
            {
                Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        public void SetBounds(int left, int top, int width, int height)
        {
            try
            {
                // Takes desktop coordinates. Because StartPosition is Manual, these bounds are
                // kept when the dialog is shown.
                Dialog.SetDesktopBounds(left, top, width, height);
            }
            catch (Exception ex)
            {
                Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        public virtual void CloseSplashScreen()
        {
            try
            {
                if (Dialog != null)
                {
                    Dialog.Close();
                    // From here on Dialog is null, so ShowSplashScreen and SetBounds throw until a
                    // derived class assigns a new dialog.
                    Dialog = null;
                }
            }
            catch (Exception ex)
            {
                Diagnostics.UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

	    #region IDisposable Members
		
		public void Dispose()
		{
		    try
		    {
			    Dispose(true);
			    System.GC.SuppressFinalize(this);
		    }
		    catch (Exception ex)
		    {
		        Diagnostics.UnhandledErrorHandler.HandleException(ex);
		        throw;
		    }
		}

		protected virtual void Dispose(bool disposing)
		{
			// Only the explicit Dispose path releases the dialog. Dispose(false) does nothing
			// here.
			if ( disposing == true )
			{
			    if (Dialog != null)
				{
					Dialog.Dispose();
					Dialog = null;
				}
			}
		}
		#endregion

		protected class SplashDialog : Form
		{
		    public SplashDialog()
			{
			    FormBorderStyle = FormBorderStyle.None;
			    StartPosition = FormStartPosition.Manual; 
			    ShowInTaskbar = false;
				AllowTransparency = true;
			}
		}
	}
}
