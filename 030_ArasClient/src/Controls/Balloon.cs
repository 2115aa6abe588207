/*
 * Shows a tracking balloon tooltip that warns Caps Lock is on, at a point the caller sets. The
 * COM-visible Balloon control checks the key state in DisplayIfCapsLockOn and uses its
 * balloonIsShown flag to show or hide one MessageBalloon at a time. MessageBalloon builds a native
 * tooltip window inside a MessageTool, registers a tool with it, and switches tracking on or off
 * with TTM_TRACKACTIVATE. MessageTool watches that window's messages and raises DeActivate on a
 * left click, and MessageBalloon answers by hiding itself. SetPosition must come before the
 * balloon is shown, because the point is copied only when a new MessageBalloon is built.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Windows.Forms;
using Aras.Diagnostics;
using System.Runtime.InteropServices;
using System.Security.Permissions;

namespace Aras.Client.Controls
{
    [ComVisible(true), Guid("225B2626-4639-4858-AE87-3A4707F646B7"), ClassInterface(ClassInterfaceType.None)]
    public class Balloon : UserControl, IBalloonComIncoming
    {
        #region Events
        /// <summary>
        /// Raised by OnLoad after the base load work; because the event is private, only code
        /// inside Balloon can attach handlers.
        /// </summary>
        private event OnLoadHandler Onload;
        #endregion Events

        /// <summary>
        /// The base call runs first, so the control's own Load subscribers fire before Onload; the
        /// null check skips raising the event when no handler is attached.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            if (Onload != null)
            {
                Onload();
            }
        }

        #region Methods

        /// <summary>
        /// Queries the key through GetKeyState and compares the raw result on every call, with no
        /// caching.
        /// </summary>
        static private bool CapsLockIsOn()
        {
            int state = NativeMethods.GetKeyState(20);   // 20 is the VK_CAPITAL virtual key code for CAPSLOCK key
            return state == 1;   // 1 means On 0 means OFF    
        }

        /// <summary>
        /// Compares the live key state with balloonIsShown. A call shows the balloon only when Caps
        /// Lock is on and none is shown, hides it only when Caps Lock is off and one is shown, and
        /// does nothing otherwise. When the first test fails, the key is queried a second time.
        /// </summary>
        public void DisplayIfCapsLockOn()
        {
            try
            {
                if (CapsLockIsOn() && !balloonIsShown)
                {
                    ShowBalloon();
                }
                else if (!CapsLockIsOn() && balloonIsShown)
                {
                    HideBalloon();
                }
            }
            catch (Exception ex)
            {
                // Hands the exception to UnhandledErrorHandler and then rethrows with a bare
                // throw, which keeps the original stack trace, so the COM caller still receives
                // the failure; SetPosition and HideBalloon follow the same pattern.
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Only stores the point: a balloon that is already visible does not move, and the next
        /// ShowBalloon copies the point into the new MessageBalloon.
        /// </summary>
        public void SetPosition(int left, int top)
        {
            try
            {
                balloonLocation = new System.Drawing.Point(left, top);
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }

        /// <summary>
        /// Builds a fresh MessageBalloon whose parent is this control, whose client area becomes
        /// the tool rectangle. It fills in location, title, warning icon and the text found under
        /// the resource key ShowBalloon. These must be set before Show, because CreateTool reads
        /// them only then.
        /// </summary>
        private void ShowBalloon()
        {
            m_mb = new MessageBalloon(this);

            m_mb.Location = balloonLocation;
            m_mb.Title = "Caps Lock is On";
            m_mb.TitleIcon = NativeStructures.TooltipIcon.Warning;
            m_mb.Text = UtilsResourceManager.GetString("ShowBalloon");
            m_mb.Show();
            balloonIsShown = true;
        }

        /// <summary>
        /// Disposing the MessageBalloon hides its tooltip and destroys its window. m_mb keeps the
        /// disposed instance, and a later call disposes it again, which does nothing because of its
        /// disposed flag. The shown flag is cleared even if no balloon was ever created.
        /// </summary>
        public void HideBalloon()
        {
            try
            {
                if (m_mb != null) m_mb.Dispose();
                balloonIsShown = false;
            }
            catch (Exception ex)
            {
                UnhandledErrorHandler.HandleException(ex);
                throw;
            }
        }
        #endregion Methods

        #region MessageTool Class
        /// <summary>
        /// Owns the native tooltip window that CreateTool creates and sees its messages, so a click
        /// on the balloon becomes the DeActivate event.
        /// </summary>
        [SecurityPermission(SecurityAction.Demand, UnmanagedCode = true)]
        private class MessageTool : System.Windows.Forms.NativeWindow
        {
            #region Fields
            private const int WM_LBUTTONDOWN = 0x0201;


            /// <summary>
            /// Backing delegate for DeActivate; it changes only through the CompareExchange loops
            /// below and is read in WndProc.
            /// </summary>
            private DeActivateEventHandler deActivateHandler;
            #endregion Fields

            #region Events
            public event DeActivateEventHandler DeActivate
            {
                // Lock-free add: retries Combine with CompareExchange until no other thread
                // changed deActivateHandler in between.
                add
                {
                    DeActivateEventHandler m;
                    DeActivateEventHandler temp = deActivateHandler;
                    do
                    {
                        m = temp;
                        DeActivateEventHandler n = (DeActivateEventHandler)Delegate.Combine(m, value);
                        temp = System.Threading.Interlocked.CompareExchange<DeActivateEventHandler>(ref deActivateHandler, n, m);
                    } while ((object)temp != (object)m);
                }
                // Same retry loop as add, but with Delegate.Remove. Removing a handler that is not
                // attached yields the same list, so the exchange succeeds on the first pass when
                // no other thread interferes.
                remove
                {
                    DeActivateEventHandler m;
                    DeActivateEventHandler temp = deActivateHandler;
                    do
                    {
                        m = temp;
                        DeActivateEventHandler n = (DeActivateEventHandler)Delegate.Remove(m, value);
                        temp = System.Threading.Interlocked.CompareExchange<DeActivateEventHandler>(ref deActivateHandler, n, m);
                    } while ((object)temp != (object)m);
                }
            }
            #endregion Events

            #region Overridden Methods
            /// <summary>
            /// On a left mouse press in the tooltip window, the handlers run before base.WndProc.
            /// For MessageBalloon the handler is Hide, which turns tracking off and destroys this
            /// window's handle, so the balloon disappears on the first click in it.
            /// </summary>
            protected override void WndProc(ref Message m)
            {
                if ((m.Msg == WM_LBUTTONDOWN) && (deActivateHandler != null))
                {
                    deActivateHandler();
                }

                base.WndProc(ref m);
            }
            #endregion Overridden Methods
        }
        #endregion

        #region MessageBalloon Class
        /// <summary>
        /// Wraps one native balloon tooltip: the setters only store values, Show rebuilds the
        /// window from them, and Hide or Dispose takes it down.
        /// </summary>
        private class MessageBalloon : IDisposable
        {
            #region Fields
            private const string TOOLTIPS_CLASS = "tooltips_class32";
            private const int WS_POPUP = unchecked((int)0x80000000);
            private const int WM_USER = 0x400;
            private const int SWP_NOSIZE = 0x0001;
            private const int SWP_NOMOVE = 0x0002;
            private const int SWP_NOACTIVATE = 0x0010;
            private const int SWP_NOZORDER = 0x0004;
            private const int TTS_ALWAYSTIP = 0x1;
            private const int TTS_NOPREFIX = 0x2;
            private const int TTS_BALLOON = 0x40;
            private const int TTS_CLOSE = 0x80;
            private const int TTM_TRACKPOSITION = WM_USER + 18;
            private const int TTM_SETMAXTIPWIDTH = WM_USER + 24;
            private const int TTM_TRACKACTIVATE = WM_USER + 17;
            private const int TTM_ADDTOOL = WM_USER + 50;
            private const int TTM_SETTITLE = WM_USER + 33;
            private const int TTF_IDISHWND = 0x1;
            private const int TTF_SUBCLASS = 0x0010;
            private const int TTF_TRACK = 0x0020;
            private const int TTF_ABSOLUTE = 0x0080;
            private const int TTF_TRANSPARENT = 0x0100;
            private const int TTF_CENTERTIP = 0x0002;
            private const int TTF_PARSELINKS = 0x1000;
            /// <summary>
            /// Passed to SetWindowPos as the insert-after handle, which puts the tooltip window in
            /// the topmost Z order.
            /// </summary>
            private readonly IntPtr HWND_TOPMOST = new IntPtr(-1);
            private MessageTool m_tool;
            /// <summary>
            /// Sent with TTM_SETMAXTIPWIDTH, so text longer than 300 pixels wraps.
            /// </summary>
            private int m_maxWidth = 300;
            private string m_text = "FMS Balloon Tooltip Control Display Message";
            private string m_title = "FMS Balloon Tooltip Message";
            private System.Windows.Forms.Control m_parent;
            /// <summary>
            /// The TOOLINFO sent with TTM_ADDTOOL. It is kept so that Display can send the same
            /// tool with TTM_TRACKACTIVATE.
            /// </summary>
            NativeStructures.TOOLINFO ti;
            NativeStructures.TooltipIcon m_titleIcon;
            private System.Drawing.Point location;
            /// <summary>
            /// Set by the first Dispose, so Hide runs only once across Dispose and the finalizer.
            /// </summary>
            private bool disposed = false;
            #endregion Fields

            #region Ctors
            /// <summary>
            /// Initializes a new instance of the <see cref="MessageBalloon"/> class.
            /// </summary>
            public MessageBalloon()
            {
                this.m_tool = new MessageTool();
                // A click in the tooltip window raises DeActivate, which hides this balloon; the
                // other constructor subscribes the same way.
                this.m_tool.DeActivate += new DeActivateEventHandler(this.Hide);
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="MessageBalloon"/> class.
            /// </summary>
            /// <param name="parent">The parent.</param>
            public MessageBalloon(System.Windows.Forms.Control parent)
            {
                // CreateTool reads m_parent.Handle for the tool's owner and rectangle, so the
                // parent must be non-null before Show.
                this.m_parent = parent;
                this.m_tool = new MessageTool();
                this.m_tool.DeActivate += new DeActivateEventHandler(this.Hide);
            }

            /// <summary>
            /// Destructor.
            /// </summary>
            ~MessageBalloon()
            {
                // Runs the same hide path from the finalizer when Dispose was never called.
                this.Dispose(false);
            }
            #endregion Ctors

            #region Dispose Methods
            /// <summary>
            /// Hides the balloon and suppresses finalization.
            /// </summary>
            public void Dispose()
            {
                this.Dispose(true);
                // Dispose(true) has already hidden the balloon, so the finalizer is no longer
                // needed.
                GC.SuppressFinalize(this);
            }

            /// <summary>
            /// Releases the unmanaged resources used by the <see cref="MessageBalloon"/> and optionally releases the managed resources.
            /// </summary>
            /// <param name="disposing">true to release both managed and unmanaged resources; false to release only unmanaged resources.</param>
            protected virtual void Dispose(bool disposing)
            {
                // The disposing and finalizer paths both just hide the balloon; the flag makes
                // every call after the first do nothing.
                if (!this.disposed)
                {
                    this.Hide();
                }

                this.disposed = true;
            }
            #endregion

            /// <summary>
            /// Creates the tooptip.
            /// </summary>
            [SecurityPermission(SecurityAction.Demand, UnmanagedCode = true)]
            private void CreateTool()
            {
                // Creates a popup window of the system tooltip class with balloon shape, close
                // button, always-show and no-prefix styles. CreateHandle gives MessageTool this
                // handle, so its WndProc sees the window's messages.
                CreateParams cp = new CreateParams();
                cp.ClassName = TOOLTIPS_CLASS;
                cp.Style = WS_POPUP | TTS_ALWAYSTIP | TTS_NOPREFIX | TTS_BALLOON | TTS_CLOSE;

                this.m_tool.CreateHandle(cp);

                // The tool is identified by a window handle (TTF_IDISHWND), with uId set to the
                // tooltip's own handle. It is positioned by tracking (TTF_TRACK) rather than
                // following the mouse, and is owned by the parent control's window.
                this.ti = new NativeStructures.TOOLINFO();
                this.ti.cbSize = Marshal.SizeOf(this.ti);
                this.ti.uFlags = TTF_IDISHWND | TTF_SUBCLASS | TTF_TRACK | TTF_TRANSPARENT | TTF_PARSELINKS;
                this.ti.uId = this.m_tool.Handle;
                this.ti.lpszText = this.m_text;
                this.ti.hwnd = this.m_parent.Handle;
                // The tool rectangle starts as the parent's client rectangle and is then passed
                // through ClientToScreen with the parent's handle.
                NativeMethods.GetClientRect(this.m_parent.Handle, ref this.ti.rect);
                NativeMethods.ClientToScreen(this.m_parent.Handle, ref this.ti.rect);

                // SWP_NOSIZE and SWP_NOMOVE make the zero position and size be ignored, so only
                // the Z order changes; SWP_NOACTIVATE leaves focus where it is.
                NativeMethods.SetWindowPos(this.m_tool.Handle, this.HWND_TOPMOST, 0, 0, 0, 0, SWP_NOACTIVATE |
                    SWP_NOSIZE | SWP_NOMOVE);

                // TTM_ADDTOOL takes a pointer, so the struct is copied to unmanaged memory, sent,
                // and read back into ti. Display then sends the tool as the control left it. The
                // buffer stays allocated until the end of the method.
                IntPtr ptrTI = Marshal.AllocHGlobal(Marshal.SizeOf(this.ti));
                Marshal.StructureToPtr(this.ti, ptrTI, false);
                NativeMethods.SendMessage(this.m_tool.Handle, TTM_ADDTOOL, new IntPtr(0), ptrTI);
                this.ti = (NativeStructures.TOOLINFO)Marshal.PtrToStructure(ptrTI, typeof(NativeStructures.TOOLINFO));

                NativeMethods.SendMessage(this.m_tool.Handle, TTM_SETMAXTIPWIDTH, new IntPtr(0), new IntPtr(this.m_maxWidth));

                // The title goes as an unmanaged string, with the icon value in wParam.
                IntPtr ptrTitle = Marshal.StringToHGlobalAuto(this.m_title);
                NativeMethods.SendMessage(this.m_tool.Handle, TTM_SETTITLE, new IntPtr((int)this.m_titleIcon), ptrTitle);

                this.SetBalloonPosition(this.location);

                // Both unmanaged buffers are freed only after every message that uses them has
                // been sent.
                Marshal.FreeHGlobal(ptrTI);
                Marshal.FreeHGlobal(ptrTitle);
            }

            /// <summary>
            /// Sets the balloon position.
            /// </summary>
            /// <param name="loc">The LOC.</param>
            private void SetBalloonPosition(System.Drawing.Point loc)
            {
                // Packs x into the low 16 bits and y into the high 16 bits of lParam, the form
                // TTM_TRACKPOSITION takes.
                int iLparam = MAKELONG(loc.X, loc.Y);
                IntPtr param = new IntPtr(iLparam);
                NativeMethods.SendMessage(this.m_tool.Handle, TTM_TRACKPOSITION, new IntPtr(0), param);
            }

            /// <summary>
            /// Displays the specified show.
            /// </summary>
            /// <param name="show">The show.</param>
            [SecurityPermission(SecurityAction.Demand, UnmanagedCode = true)]
            private void Display(int show)
            {
                // Sends TTM_TRACKACTIVATE with show as wParam. Show passes -1, a nonzero value
                // that turns tracking on, and Hide passes 0 to turn it off. The TOOLINFO is
                // marshalled into a fresh buffer on each call and freed right after.
                IntPtr ptrTI = Marshal.AllocHGlobal(Marshal.SizeOf(this.ti));
                Marshal.StructureToPtr(this.ti, ptrTI, false);

                NativeMethods.SendMessage(this.m_tool.Handle, TTM_TRACKACTIVATE, new IntPtr(show), ptrTI);
                Marshal.FreeHGlobal(ptrTI);
            }

            /// <summary>
            /// Hides this instance.
            /// </summary>
            [SecurityPermission(SecurityAction.Demand, UnmanagedCode = true)]
            public void Hide()
            {
                // Show calls this first, so showing again tears down the previous window before a
                // new one is created.
                this.Display(0);
                this.m_tool.DestroyHandle();
            }

            /// <summary>
            /// MAKELONGs the specified lo word.
            /// </summary>
            /// <param name="loWord">The lo word.</param>
            /// <param name="hiWord">The high word.</param>
            /// <returns></returns>
            private static int MAKELONG(int loWord, int hiWord)
            {
                // Example: (100, 200) gives (200 << 16) | 100 = 13107300. The mask keeps a
                // negative x out of the high word, so x = -1 becomes 0xFFFF.
                return ((hiWord << 16) | (loWord & 0xffff));
            }

            #region Properites
            /// <summary>
            /// Gets or sets the title.
            /// </summary>
            /// <value>The title.</value>
            internal string Title
            {
                // Like the other setters below, this only stores the value. CreateTool reads it on
                // the next Show, so a change made while the balloon is visible appears only then.
                set { this.m_title = value; }
            }

            /// <summary>
            /// Gets or sets the title icon.
            /// </summary>
            /// <value>The title icon.</value>
            internal NativeStructures.TooltipIcon TitleIcon
            {
                set
                {
                    this.m_titleIcon = value;
                }
            }

            /// <summary>
            /// Gets or sets the text.
            /// </summary>
            /// <value>The text.</value>
            internal string Text
            {
                set { this.m_text = value; }
            }

            /// <summary>
            /// Gets or sets the location.
            /// </summary>
            /// <value>The location.</value>
            internal System.Drawing.Point Location
            {
                set { this.location = value; }
            }
            #endregion Properites
            #region Public Methods
            /// <summary>
            /// Shows this instance.
            /// </summary>
            public void Show()
            {
                // Hide removes any earlier window, CreateTool builds and positions a new one from
                // the current fields, and Display(-1) makes it visible. CreateTool must follow
                // Hide because it calls CreateHandle on the same MessageTool.
                this.Hide();
                this.CreateTool();
                this.Display(-1);
            }

            #endregion Public Methods
        }
        #endregion

        /// <summary>
        /// The balloon currently or last shown; each ShowBalloon replaces it and HideBalloon
        /// disposes it.
        /// </summary>
        private MessageBalloon m_mb;
        /// <summary>
        /// True between ShowBalloon and HideBalloon; DisplayIfCapsLockOn uses it to avoid showing
        /// or hiding twice.
        /// </summary>
        private bool balloonIsShown;
        /// <summary>
        /// Set by SetPosition and copied into each new MessageBalloon; it stays at (0, 0) until
        /// SetPosition is called.
        /// </summary>
        private System.Drawing.Point balloonLocation;
    }
}
