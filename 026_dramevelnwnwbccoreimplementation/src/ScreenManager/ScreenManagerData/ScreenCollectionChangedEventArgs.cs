/*
 * Event data for ScreenCollection.ScreenCollectionChanged, carrying an optional new screen that
 * only code in this assembly can set or read.
 */
using System;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    public class ScreenCollectionChangedEventArgs : EventArgs
    {
        private Screen _newScreen;
        internal Screen NewScreen
        {
            get { return _newScreen; }
        }

        internal ScreenCollectionChangedEventArgs(Screen newScreen)
        {
            _newScreen = newScreen;
        }
    }
}
