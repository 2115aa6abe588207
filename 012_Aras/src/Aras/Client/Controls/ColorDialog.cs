/*
 * Exposes a COM-callable GetColor that shows the extended color dialog and returns a color string.
 * The input string is parsed into an initial color and also passed through raw so named entries
 * can be preselected. The custom-color palette is kept in a static array across calls. Errors are
 * reported to the shared handler and rethrown.
 */
using Aras.Diagnostics;
using System;
using System.Drawing;
using System.Globalization;
using System.Resources;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Aras.Client.Controls {
    [Guid("1256C51F-372D-48cf-8AB1-3AE37E0609D7")]
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class ColorDialog : UserControl, IColorDialogComIncoming {
        /// <summary>
        /// Runs once per type, before the first dialog opens.
        /// </summary>
        static ColorDialog() {
            UnhandledErrorHandler.AttachThreadExceptionHandler();
            Application.EnableVisualStyles();
        }

        public String GetColor(String color, [Optional] object useCustomCombo) {
            try {
                bool isCustomComboUsed = false;
                // Only a boxed bool enables the combo; a missing or non-bool argument leaves it
                // off.
                if (useCustomCombo is bool) {
                    isCustomComboUsed = (bool)useCustomCombo;
                }
                using (var cd = new ArasColorDialog(isCustomComboUsed)) {
                    cd.FullOpen = true;
                    cd.CustomColors = SavedCustomColors;
                    cd.Color = StringToColor(color);
                    cd.ColorString = color;
                    // Cancel returns the caller's original string unchanged.
                    var result = ((cd.ShowDialog() == DialogResult.OK) ? cd.returnValue : color);
                    SavedCustomColors = cd.CustomColors;
                    return result;
                }
            }
            catch (Exception error) {
                UnhandledErrorHandler.HandleException(error);
                throw;
            }
        }

        #region Static Methods
        static int[] SavedCustomColors = { 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff, 0xffffff };

        /// <summary>
        /// Null gives black. "#rrggbb" loses its hash, and other strings are first checked against
        /// the custom names. Six characters are parsed as hex, e.g. "#ff8000" gives alpha 0, R 255,
        /// G 128, B 0. A hex parse failure or any other length falls back to Color.FromName.
        /// </summary>
        static Color StringToColor(string paramValue) {
            if (paramValue == null) {
                return Color.FromName("Black");
            }
            Color result;
            if (paramValue.Length == 7 && paramValue.StartsWith("#")) {
                paramValue = paramValue.Substring(1);
            } else {
                Color mappedColorStr2Color = ArasColorDialog.mapColorStr2Color(paramValue);
                if (!mappedColorStr2Color.IsEmpty) {
                    return mappedColorStr2Color;
                }
            }
            if (paramValue.Length == 6) {
                try {
                    int red = int.Parse(paramValue.Substring(0, 2), NumberStyles.HexNumber);
                    int green = int.Parse(paramValue.Substring(2, 2), NumberStyles.HexNumber);
                    int blue = int.Parse(paramValue.Substring(4, 2), NumberStyles.HexNumber);
                    result = Color.FromArgb(0, red, green, blue);
                } catch (FormatException) {
                    result = Color.FromName(paramValue);
                }
            } else {
                result = Color.FromName(paramValue);
            }
            return result;
        }
        #endregion
    }
}
