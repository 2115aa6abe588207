/*
 * Extends the standard color picker and can embed a drop-down of named colors that have no hex
 * form into the native dialog. When enabled, the constructor builds a panel holding the combo.
 * HookProc then runs the rest. On WM_INITDIALOG it reparents the panel into the dialog, places it
 * between the Cancel and add-to-custom-colors buttons, and preselects the entry matching
 * ColorString. After setup, color-control messages make it sample a pixel from one dialog item and
 * write that color's hex string into the combo's first entry. returnValue then reports either the
 * combo choice or the hex of Color.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.Drawing;

namespace Aras.Client.Controls
{
    internal class ArasColorDialog : System.Windows.Forms.ColorDialog
    {
        /// <summary>
        /// Dialog item ids passed to GetDlgItem: the item sampled for the current color, and the
        /// two buttons the panel is placed between.
        /// </summary>
        private const int _COLOR_FIELD_ID = 0x02C5;
        private const int _CANCEL_BUTTON_ID = 0x2;
        private const int _ADD_TO_CUSTOM_COLORS_BUTTON_ID = 0x02C8;
        //used for particular color which doesn't have hexadecimal value
        internal static string[] customColorsArr = new string[]{ "btnface"};

        /// <summary>
        /// Stays null when the combo is not requested, which makes HookProc defer every message to
        /// the base dialog.
        /// </summary>
        private Control _userControl;

        private ComboBox _colorCombo;
        /// <summary>
        /// Named combo entry the user picked; while non-null it overrides the picked color in
        /// returnValue.
        /// </summary>
        private string _colorFromCombo;        
        private Color _prevSelectedColor;
        /// <summary>
        /// Set once WM_INITDIALOG has been handled; guards against repeating the layout and keeps
        /// pixel sampling off until the panel exists.
        /// </summary>
        private bool _dialogInitFinished;
        /// <summary>
        /// Set on the first WM_SETCURSOR and never reset; after that, any color change discards a
        /// named choice.
        /// </summary>
        private bool _isCursorInsideWindow;
        /// <summary>
        /// Must be set before ShowDialog, because WM_INITDIALOG reads it to preselect a named
        /// entry.
        /// </summary>
        internal string ColorString;

        /// <summary>
        /// Write-only; each distinct color replaces combo item 0 with its hex text. Inserting at 1
        /// and then removing 0 keeps the named entries at indexes 1 and up.
        /// </summary>
        private Color _newSelectedColor
        {
            set
            {
                if (_prevSelectedColor == value || _userControl == null)
                {
                    return;
                }
                if (_isCursorInsideWindow)
                {
                    _colorFromCombo = null;
                }
                var hexStr = getHexString(value);
                _colorCombo.Items.Insert(1, hexStr);
                _colorCombo.Items.RemoveAt(0);
                // Item 0 is selected only when no named entry is active, so a preselected named
                // color survives the initial assignment in HookProc.
                if (_colorCombo.SelectedIndex != 0 && _colorFromCombo == null)
                {
                    _colorCombo.SelectedIndex = 0;
                }
                _prevSelectedColor = value;
            }
        }

        /// <summary>
        /// Returns the system button-face color for the first custom name and Color.Empty
        /// otherwise; StringToColor reads Empty as "not a named color".
        /// </summary>
        internal static Color mapColorStr2Color(string customColorStr)
        {
            Color color = Color.Empty;
            if (customColorStr == customColorsArr[0])
            {
                color = ((SolidBrush)SystemBrushes.Control).Color;
            }
            return color;
        }

        /// <summary>
        /// With showCustomCombo false no panel is built and the dialog behaves like the base class.
        /// </summary>
        public ArasColorDialog(bool showCustomCombo)
        {
            if (showCustomCombo)
            {
                Panel userControl = null;
                try
                {
                    userControl = new Panel();
                    userControl.BorderStyle = BorderStyle.None;
                    {
                        _colorCombo = new ComboBox();
                        userControl.Controls.Add(_colorCombo);
                        _colorCombo.Dock = DockStyle.Fill;
                        _colorCombo.DropDownStyle = ComboBoxStyle.DropDownList;
                        // Placeholder for the live hex entry at index 0; the named colors follow
                        // at index i+1, matching fromCustomCombo in HookProc.
                        _colorCombo.Items.Add("#000000");
                        for (int i = 0; i < customColorsArr.Length; i++)
                        {
                            _colorCombo.Items.Add(customColorsArr[i]);
                        }
                        _colorCombo.SelectedIndex = 0;
                        _colorCombo.SelectionChangeCommitted += _colorCombo_SelectionChangeCommitted;
                        {
                            ToolTip tip = null;
                            try
                            {
                                tip = new ToolTip();
                                tip.AutoPopDelay = 2500;
                                tip.InitialDelay = 500;
                                tip.ReshowDelay = 500;
                                tip.ShowAlways = true;
                                tip.SetToolTip(_colorCombo, calendar.ColorDialogResourceManager.GetString("SelectNonHexSupportedColor"));
                                // Nulling the local keeps the finally block from disposing the
                                // tooltip on success; it is disposed only if setup throws.
                                tip = null;
                            }
                            finally
                            {
                                if (tip != null) { tip.Dispose(); }
                            }
                        }                       
                    }                   
                    this._userControl = userControl;
                    // Ownership passes to the field; the finally block disposes the panel only if
                    // construction failed earlier.
                    userControl = null;
                }
                finally
                {
                    if (userControl != null) { userControl.Dispose(); }
                }
            }
        }

        internal string returnValue
        {
            get
            {
                if (_colorFromCombo != null)
                {
                    return _colorFromCombo;
                }
                return getHexString(this.Color);
            }
        }

        protected override IntPtr HookProc(IntPtr hWnd, int msg, IntPtr wparam, IntPtr lparam)
        {
            if (_userControl == null || hWnd == IntPtr.Zero)
            {
                return base.HookProc(hWnd, msg, wparam, lparam);
            }
            IntPtr controlHandle;

            // Color-control messages arrive while the dialog repaints, so the pixel at (3,3) of
            // the sampled item is read then; a negative GetPixel result is skipped as a failure.
            if (msg >= WindowMessage.WM_CTLCOLORMSGBOX && msg <= WindowMessage.WM_CTLCOLORSTATIC)
            {
                if (_dialogInitFinished)
                {
                    controlHandle = NativeMethods.GetDlgItem(hWnd, _COLOR_FIELD_ID);
                    if (controlHandle != IntPtr.Zero)
                    {
                        var hdc = NativeMethods.GetDC(controlHandle);
                        var rgb = NativeMethods.GetPixel(hdc, 3, 3);
                        if (rgb > -1)
                        {
                            _newSelectedColor = ColorTranslator.FromWin32(rgb);
                        }
                        NativeMethods.ReleaseDC(controlHandle, hdc);
                    }
                }
            }
            if (msg != WindowMessage.WM_SETCURSOR)
            {
                if (msg == WindowMessage.WM_INITDIALOG && !_dialogInitFinished)
                {
                    NativeMethods.SetParent(_userControl.Handle, hWnd);

                    IntPtr cancelBtn = NativeMethods.GetDlgItem(hWnd, _CANCEL_BUTTON_ID);
                    IntPtr addToCustomColorButton = NativeMethods.GetDlgItem(hWnd, _ADD_TO_CUSTOM_COLORS_BUTTON_ID);
                    int marginLeftRight = 2;
                    int borderHiddenOffset = 3;//(-3, -3) of window

                    RECT rcWnd = new RECT();
                    NativeMethods.GetWindowRect(hWnd, ref rcWnd);
                    RECT rcWndClient = new RECT();
                    NativeMethods.GetClientRect(hWnd, ref rcWndClient);

                    RECT rcCancelBtn = new RECT();
                    NativeMethods.GetWindowRect(cancelBtn, ref rcCancelBtn);
                    RECT rcAddBtn = new RECT();
                    NativeMethods.GetWindowRect(addToCustomColorButton, ref rcAddBtn);

                    // Layout is derived from screen rectangles. Example: window left 100, Cancel
                    // right 300 and add button left 400 give left 300-100+2-3=199 and width
                    // 400-300-4=96, with the height equal to Cancel's.
                    int controlLeft = (rcCancelBtn.right - rcWnd.left + marginLeftRight - borderHiddenOffset);
                    // Converts the add button's bottom from screen space to the client area by
                    // subtracting its distance from the window bottom.
                    int btnTop = (rcWndClient.bottom - (rcWnd.bottom - rcAddBtn.bottom));
                    int controlWidth = rcAddBtn.left - rcCancelBtn.right - 2 * marginLeftRight;
                    int controlHeight = rcCancelBtn.bottom - rcCancelBtn.top;
                    int controlTop = btnTop - controlHeight + borderHiddenOffset;

                    _userControl.Left = controlLeft;
                    _userControl.Top = controlTop;
                    _userControl.Width = controlWidth;
                    _userControl.Height = controlHeight;

                    int fromCustomCombo = 0;
                    for (int i = 0; i < customColorsArr.Length; i++)
                    {
                        if (customColorsArr[i] == ColorString)
                        {
                            fromCustomCombo = i + 1;
                        }
                    }
                    // When ColorString names a custom entry, that entry is selected and recorded
                    // as the result until the user changes the color.
                    if (fromCustomCombo > 0)
                    {
                        _colorCombo.SelectedIndex = fromCustomCombo;
                        _colorFromCombo = ColorString;
                    }

                    _newSelectedColor = this.Color;
                    _dialogInitFinished = true;
                }
            }
            else
            {
                _isCursorInsideWindow = true;
            }
            return base.HookProc(hWnd, msg, wparam, lparam);
        }

        internal static string getHexString(Color clr)
        {
            // Lowercase hex with two digits per channel, e.g. R=255, G=10, B=0 gives "#ff0a00".
            return String.Format("#{0}{1}{2}", ConvertByteToString(clr.R), ConvertByteToString(clr.G), ConvertByteToString(clr.B));
        }

        static string ConvertByteToString(byte b)
        {
            return b.ToString("x").PadLeft(2, '0');
        }

        /// <summary>
        /// Raised only for user selections, so the SelectedIndex assignments in code do not
        /// overwrite the stored choice. Choosing item 0 stores its hex text.
        /// </summary>
        void _colorCombo_SelectionChangeCommitted(object sender, EventArgs e)
        {
            _colorFromCombo = _colorCombo.SelectedItem.ToString();
        }
    }
}
