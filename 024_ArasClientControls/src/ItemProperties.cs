using System;
using System.ComponentModel;
using System.Drawing;

namespace Aras.Client.Controls
{
    /// <summary>
    /// Colours and font of one node. The backups hold what an enabled node shows again after it
    /// was disabled.
    /// </summary>
    internal class ItemProperties
    {
        internal Font font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
        internal Font fontBackup;
        internal Color bgColor = Color.White;
        internal Color textColor = Color.Black;
        internal Color textColorBackup = Color.Black;
        internal Color selBgColor = SystemColors.Highlight;
        internal Color selTextColor = SystemColors.HighlightText;
        internal Color imgBorderColor = Color.Gray;

        internal ItemProperties()
        {
            fontBackup = font;
        }

        /// <summary>A copy that changes apart from this one.</summary>
        internal ItemProperties Copy()
        {
            return (ItemProperties)MemberwiseClone();
        }

        /// <summary>
        /// Reads "#rrggbb", "rrggbb" or a colour name; anything else gives the default.
        /// </summary>
        internal static Color Str2Color(string value, Color defaultColor)
        {
            if (string.IsNullOrEmpty(value)) return defaultColor;
            Color color = InternalUtils.StringToColor(value);
            return (color.A == 0 && !color.IsKnownColor) ? defaultColor : color;
        }

        /// <summary>
        /// Empty values keep the current setting. The font is written as .NET writes fonts, for
        /// example "Arial, 10pt, style=Bold". Returns whether anything changed.
        /// </summary>
        internal bool Update(string bgColor, string selBgColor, string textColor, string selTextColor, string font)
        {
            Color oldBg = this.bgColor, oldSelBg = this.selBgColor, oldText = this.textColor, oldSelText = this.selTextColor;
            Font oldFont = this.font;
            this.bgColor = Str2Color(bgColor, this.bgColor);
            this.selBgColor = Str2Color(selBgColor, this.selBgColor);
            this.textColor = this.textColorBackup = Str2Color(textColor, this.textColor);
            this.selTextColor = Str2Color(selTextColor, this.selTextColor);
            if (!string.IsNullOrEmpty(font))
            {
                this.font = this.fontBackup = (Font)new FontConverter().ConvertFromInvariantString(font);
            }
            return oldBg != this.bgColor || oldSelBg != this.selBgColor || oldText != this.textColor
                || oldSelText != this.selTextColor || !Equals(oldFont, this.font);
        }
    }
}
