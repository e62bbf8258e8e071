using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Web.Script.Serialization;

namespace NwbcThemes.ColorMappingUtil
{
    /// <summary>
    /// Reads theme variables: a JSON object of variable name to value (variables.json). "sapCompanyLogo" and
    /// "sapBackgroundImage" become the logo and background, "BaseTheme" the base theme. A theme info file is a JSON
    /// object whose "Name" is the theme name and whose "BaseTheme" (or first "Extends" entry) is the base theme.
    /// </summary>
    public class ThemeParser
    {
        public const string CompanyLogoKey = "sapCompanyLogo";
        public const string BackgroundImageKey = "sapBackgroundImage";

        public static readonly ThemeParser Instance = new ThemeParser();

        /// <summary>Reads the variables of a file, or of a resource of the application (pack URI).</summary>
        public ThemeData Parse(Uri uri)
        {
            if (uri.IsAbsoluteUri && uri.IsFile)
            {
                return Parse(uri.LocalPath);
            }
            var info = System.Windows.Application.GetResourceStream(uri);
            using (var reader = new StreamReader(info.Stream))
            {
                return ParseJson(reader.ReadToEnd());
            }
        }

        public ThemeData Parse(string path)
        {
            return ParseJson(File.ReadAllText(path));
        }

        internal ThemeData ParseJson(string json)
        {
            var data = new ThemeData();
            foreach (var variable in ReadObject(json))
            {
                string value = variable.Value as string;
                if (value == null)
                {
                    continue;
                }
                data.Colors[variable.Key] = value;
                if (variable.Key == CompanyLogoKey)
                {
                    data.CompanyLogo = new ThemeParameter { Key = variable.Key, Value = value };
                }
                else if (variable.Key == BackgroundImageKey)
                {
                    data.BackgroundImage = new ThemeParameter { Key = variable.Key, Value = value };
                }
                else if (variable.Key == "BaseTheme")
                {
                    data.BaseTheme = value;
                }
            }
            return data;
        }

        /// <summary>Adds name and base theme of a theme info file to the data.</summary>
        public ThemeData ParseThemeInfo(string path, ThemeData data)
        {
            return ParseThemeInfoJson(File.ReadAllText(path), data);
        }

        internal ThemeData ParseThemeInfoJson(string json, ThemeData data)
        {
            var info = ReadObject(json);
            object value;
            if (info.TryGetValue("Name", out value) && value is string)
            {
                data.ThemeName = (string)value;
            }
            if (info.TryGetValue("BaseTheme", out value) && value is string)
            {
                data.BaseTheme = (string)value;
            }
            else if (info.TryGetValue("Extends", out value) && value is ArrayList && ((ArrayList)value).Count > 0)
            {
                data.BaseTheme = ((ArrayList)value)[0] as string;
            }
            return data;
        }

        private static Dictionary<string, object> ReadObject(string json)
        {
            return new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.Deserialize<Dictionary<string, object>>(json)
                   ?? new Dictionary<string, object>();
        }
    }
}
