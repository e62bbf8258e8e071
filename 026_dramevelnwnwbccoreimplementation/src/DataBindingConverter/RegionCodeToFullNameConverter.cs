/*
 * Converts a two-letter language code to its translated display name and back. The lookup table is
 * built on first use from the client language enumeration, skipping its auto member. Each entry is
 * keyed by the upper-cased member name and holds the translation of a text ID derived from that
 * key. Members without such a text ID are left out.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Data;

using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.translation;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class RegionCodeToFullNameConverter : IValueConverter
    {
        /// <summary>
        /// The table is built once per converter instance and never refreshed, so names keep the
        /// translation that was current when it was built.
        /// </summary>
        private Dictionary<string, string> _availableLanguages;

        private Dictionary<string, string> AvailableLanguages
        {
            get
            {
                if (_availableLanguages == null)
                {
                    _availableLanguages = new Dictionary<string, string>();
                    string[] languageNames = Enum.GetNames(typeof(NwbcClientLanguage));
                    foreach (string language in languageNames)
                    {
                        if (language != NwbcClientLanguage.auto.ToString())
                        {
                            string languageuc = language.ToUpperInvariant();
                            // The text ID name is a fixed prefix followed by the upper-cased
                            // member name. A null result means there is no display text for that
                            // language.
                            NwbcTextID currentID = NwbcTextID.Get("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_" + languageuc);
                            if (currentID != null)
                            {
                                _availableLanguages.Add(languageuc, 
                                    Translation.Get(currentID));
                            }
                        }
                    }
                }
                return _availableLanguages;
            }
        }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string val = value as string;
            // Only two-character strings are looked up, and case is folded, so lower-case and
            // upper-case codes match the same entry. Anything else gives an empty string.
            if (val != null && val.Length == 2)
            {
                val = val.ToUpperInvariant();
                if (AvailableLanguages.ContainsKey(val))
                {
                    return AvailableLanguages[val];
                }
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string val = value as string;
            if (val != null)
            {
                // The reverse lookup scans the entries and returns the first key whose display
                // name equals the value exactly. An unknown name gives an empty string.
                foreach (string key in AvailableLanguages.Keys)
                {
                    if (AvailableLanguages[key].Equals(val))
                    {
                        return key;
                    }
                }
            }
            return "";
        }
    }
}
