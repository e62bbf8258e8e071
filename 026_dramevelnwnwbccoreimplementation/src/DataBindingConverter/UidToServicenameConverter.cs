/*
 * Shows a service's name in place of its ID. A string ID is looked up in the landscape singleton,
 * and if a service is found its Name is returned; otherwise the value passes through unchanged.
 * ConvertBack returns the value exactly as given.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter {
    class UidToServicenameConverter : IValueConverter {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            String id = value as String;

            if (id != null) {
                LandscapeServiceSapGui service = (LandscapeServiceSapGui) Landscape.Instance.GetServiceById(id);
                // If the lookup returns null, the ID itself is returned by the fallthrough below.
                if (service != null)
                    return service.Name;
            }
            return value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            return value;
        }
    }
}
