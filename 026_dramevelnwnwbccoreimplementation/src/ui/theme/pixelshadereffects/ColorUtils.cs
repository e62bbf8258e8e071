/*
 * Converts between System.Drawing colours and hue, saturation and value, with hue in degrees and
 * saturation and value running from 0 to 1.
 */
using System;
using System.Linq;
using System.Drawing;

namespace dramevel.nw.nwbc.core.implementation.ui.theme.pixelshadereffects
{
    static class ColorUtils
    {
        internal static void RGBColorToHSV(Color color, out double hue, out double saturation, out double value)
        {
            var max = Math.Max(color.R, Math.Max(color.G, color.B));
            var min = Math.Min(color.R, Math.Min(color.G, color.B));

            hue = color.GetHue();

            // Black gives max 0, so saturation is set to 0 instead of dividing by zero; alpha is
            // ignored.
            saturation = (max == 0) ? 0 : 1d - (1d * min / max);
            value = max / 255d;
        }

        internal static Color RGBColorFromHSV(double hue, double saturation, double value)
        {
            // hi picks the 60-degree sector and f the position inside it. For hue 90, saturation
            // 1, value 1: hi 1, f 0.5, v 255, p 0, q and t 128 (Convert rounds 127.5 to even),
            // giving (128, 255, 0). Hue 360 wraps to sector 0 through the modulo, and alpha is
            // always 255.
            var hi    = Convert.ToInt32(Math.Floor(hue / 60d)) % 6;
            var f     = (hue / 60) - Math.Floor(hue / 60);

            value = value * 255;
            var v = Convert.ToInt32(value);
            var p = Convert.ToInt32(value * (1d - saturation));
            var q = Convert.ToInt32(value * (1d - f * saturation));
            var t = Convert.ToInt32(value * (1d - (1d - f) * saturation));

            switch (hi)
            {
                case 0:
                    return Color.FromArgb(255, v, t, p);
                case 1:
                    return Color.FromArgb(255, q, v, p);
                case 2:
                    return Color.FromArgb(255, p, v, t);
                case 3:
                    return Color.FromArgb(255, p, q, v);
                case 4:
                    return Color.FromArgb(255, t, p, v);
                default:
                    return Color.FromArgb(255, v, p, q);
            }
        }
    }
}
