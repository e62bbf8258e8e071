/*
 * Event arguments carrying a property name, fixed at construction and read-only, for focus-request
 * events.
 */
using dramevel.nw.nwbc.core.implementation.MVVM;
using System;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Threading;

namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    public class FocusRequestedEventArgs : EventArgs
    {
        private String _propertyName;

        public FocusRequestedEventArgs(String propertyName)
        {
            _propertyName = propertyName;
        }

        public String PropertyName
        {
            get { return _propertyName; }
        }
    }
}
