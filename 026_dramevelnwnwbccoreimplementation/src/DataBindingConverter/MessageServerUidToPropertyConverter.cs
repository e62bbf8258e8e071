/*
 * Maps a message server's UUID to one of its display properties and back again, with the property
 * name passed as the converter parameter. "SystemId" selects the name, "Host" the host and
 * "Description" the description. Lookups go through the landscape singleton, and every miss
 * returns an empty string rather than null.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    class MessageServerUidToPropertyConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string guid = value as string;
            if (guid != null)
            {
                // An unknown UUID gives an empty string. So do a non-string value, a missing
                // parameter and an unsupported property name.
                MessageServer ms = Landscape.Instance.GetMessageServerByUuid(guid);
                if (ms != null)
                {
                    string property = parameter as string;
                    if (property != null)
                    {
                        switch (property)
                        {
                            case "SystemId":
                                return ms.Name;
                            case "Host":
                                return ms.Host;
                            case "Description":
                                return ms.Description;
                        }
                    }
                }
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string val = value as string;
            string param = parameter as string;
            if (val != null && param != null)
            {
                // Converting back from "SystemId" uses a direct lookup by name and returns that
                // server's GUID, or an empty string if no server has that name.
                if (param == "SystemId")
                {
                    MessageServer ms = Landscape.Instance.GetMessageServerByName(val);
                    if (ms == null) return "";
                    return ms.GUID;
                }
                else
                {
                    // Host and Description have no dedicated lookup, so the servers are scanned in
                    // order and the first match wins. If several servers share a host or
                    // description, the earliest one's GUID is returned. The string comparison is
                    // exact and case-sensitive.
                    foreach (MessageServer ms in Landscape.Instance.MessageServers)
                    {
                        bool match = false;
                        // Any other parameter leaves match false for every server, so the result
                        // is an empty string.
                        switch (param)
                        {
                            case "Host":
                                match = ms.Host == val;
                                break;
                            case "Description":
                                match = ms.Description == val;
                                break;
                        }
                        if (match)
                        {
                            return ms.GUID;
                        }
                    }
                }
            }
            return "";
        }
    }
}
