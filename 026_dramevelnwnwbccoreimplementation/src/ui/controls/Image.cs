/*
 * Theme image that keeps its FlowDirection equal to App.FlowDirection. It copies the value at
 * construction and on each load, and subscribes to App.Current.RtlChanged while loaded. On unload
 * it drops that subscription and re-arms its Loaded handler, so a reloaded image subscribes again
 * without stacking handlers.
 */
using System;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    class Image : dramevel.nw.nwbc.uiutil.implementation.ThemeImage
    {
        public Image()
        {
            this.FlowDirection = App.FlowDirection;
            this.Loaded += new RoutedEventHandler(this.Image_Loaded);
        }

        void Image_Loaded(object sender, RoutedEventArgs e)
        {
            App.Current.RtlChanged += this.OnCurrentRtlChanged;
            this.FlowDirection = App.FlowDirection;
            this.Unloaded += new RoutedEventHandler(this.Image_Unloaded);
        }

        void OnCurrentRtlChanged(object sender, EventArgs e)
        {
            this.FlowDirection = App.FlowDirection;
        }

        void Image_Unloaded(object sender, RoutedEventArgs e)
        {
            App.Current.RtlChanged -= this.OnCurrentRtlChanged;
            this.Unloaded -= this.Image_Unloaded;
            this.Loaded -= this.Image_Loaded;
            this.Loaded += new RoutedEventHandler(this.Image_Loaded);
        }
    }
}
