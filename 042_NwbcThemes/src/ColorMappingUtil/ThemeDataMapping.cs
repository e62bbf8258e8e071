using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Media;

namespace NwbcThemes.ColorMappingUtil
{
    /// <summary>Gives the mapping of theme variables to the resources of a theme.</summary>
    public class ThemeDataMappingFactory
    {
        public static readonly ThemeDataMappingFactory Instance = new ThemeDataMappingFactory();

        /// <summary>The mapping for the theme, null without a theme id.</summary>
        public ThemeDataMapping Create(string themeId)
        {
            return string.IsNullOrEmpty(themeId) ? null : new ThemeDataMapping(themeId);
        }
    }

    /// <summary>
    /// Maps theme variables to resources: each variable with a colour value becomes a brush under the variable's name
    /// (the name the styles and the code look up, e.g. "sapShellWindowBackgroundColor"); other values are left out.
    /// </summary>
    public class ThemeDataMapping
    {
        public ThemeDataMapping(string themeId)
        {
            ThemeId = themeId;
        }

        public string ThemeId { get; private set; }

        public ResourceDictionary MapColors(Dictionary<string, string> colors)
        {
            var dictionary = new ResourceDictionary();
            foreach (var color in ColorValues(colors))
            {
                uint argb = color.Value;
                var brush = new SolidColorBrush(Color.FromArgb((byte)(argb >> 24), (byte)(argb >> 16), (byte)(argb >> 8), (byte)argb));
                brush.Freeze();
                dictionary[color.Key] = brush;
            }
            return dictionary;
        }

        /// <summary>The variables whose value is a colour, as ARGB.</summary>
        internal static Dictionary<string, uint> ColorValues(Dictionary<string, string> variables)
        {
            var result = new Dictionary<string, uint>();
            if (variables != null)
            {
                foreach (var variable in variables)
                {
                    uint argb;
                    if (TryParseColor(variable.Value, out argb))
                    {
                        result[variable.Key] = argb;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Reads a CSS colour: #rgb, #rgba, #rrggbb, #rrggbbaa, rgb(r, g, b), rgba(r, g, b, a) with a from 0 to 1, transparent.
        /// </summary>
        public static bool TryParseColor(string value, out uint argb)
        {
            argb = 0;
            if (string.IsNullOrEmpty(value))
            {
                return false;
            }
            value = value.Trim().ToLowerInvariant();
            if (value == "transparent")
            {
                return true;
            }
            if (value.StartsWith("#"))
            {
                string hex = value.Substring(1);
                if (hex.Length == 3 || hex.Length == 4)
                {
                    string doubled = "";
                    foreach (char c in hex)
                    {
                        doubled += new string(c, 2);
                    }
                    hex = doubled;
                }
                uint rgba;
                if ((hex.Length != 6 && hex.Length != 8) || !uint.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out rgba))
                {
                    return false;
                }
                argb = hex.Length == 6 ? 0xFF000000 | rgba : (rgba >> 8) | ((rgba & 0xFF) << 24);
                return true;
            }
            bool withAlpha = value.StartsWith("rgba(");
            if ((withAlpha || value.StartsWith("rgb(")) && value.EndsWith(")"))
            {
                string[] parts = value.Substring(withAlpha ? 5 : 4).TrimEnd(')').Split(',');
                if (parts.Length != (withAlpha ? 4 : 3))
                {
                    return false;
                }
                uint result = 0;
                for (int i = 0; i < 3; i++)
                {
                    byte component;
                    if (!byte.TryParse(parts[i].Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out component))
                    {
                        return false;
                    }
                    result = (result << 8) | component;
                }
                double alpha = 1;
                if (withAlpha && (!double.TryParse(parts[3].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out alpha) || alpha < 0 || alpha > 1))
                {
                    return false;
                }
                argb = ((uint)Math.Round(alpha * 255) << 24) | result;
                return true;
            }
            return false;
        }
    }
}
