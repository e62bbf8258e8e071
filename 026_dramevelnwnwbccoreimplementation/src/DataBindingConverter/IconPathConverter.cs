/*
 * Supplies the icon for a browser tab from the TabItem whose DataContext is a TabModel. For a
 * Brush target it returns a brush from application resources and caches it on the model. For an
 * ImageSource target it returns the cached image if there is one; otherwise it starts an
 * asynchronous load and returns null. The loader sets a default brush, downloads an HTTP icon,
 * decodes it into IconSource and raises a change on "IconPath", so the binding runs again and
 * picks up the cached result. A failed download or decode marks that URI invalid on the node.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Media.Imaging;

using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util;
using System.IO;

namespace dramevel.nw.nwbc.core.implementation.DataBindingConverter
{
    public class IconPathConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            TabItem tabItemParam = values[0] as TabItem;
            if (tabItemParam == null)
            {
                return null;
            }

            TabModel tabInfo = (tabItemParam != null ? tabItemParam.DataContext as TabModel : null);

            if (tabInfo == null)
            {
                return null;
            }

            // The best valid icon URI may be null, and in that case the default icon is used.
            NodeIconUri iconUri = tabInfo.NavigationContext.Node.IconUris.BestValidIconUri;

            // Only Brush and ImageSource targets are handled, and any other target type gets null.
            if (targetType == typeof(Brush))
            {
                // IconBrush acts as a per-tab cache, so the resource lookup runs again only while
                // it is null.
                if (tabInfo.IconBrush != null)
                {
                    return tabInfo.IconBrush;
                }

                // The URI's original string is used as a resource key, not as a location. A key
                // missing from the resources gives null, which is stored and therefore looked up
                // again on the next call.
                Brush icon = (iconUri != null) ? CreateBrushIcon(iconUri.Uri.OriginalString, tabInfo) : CreateDefaultIcon(tabInfo);

                tabInfo.IconBrush = icon;
                return icon;
            }
            else if (targetType == typeof(ImageSource))
            {
                // Icon is already in cache; return it
                if (tabInfo.IconSource != null)
                {
                    return tabInfo.IconSource;
                }

                // Set the key for caching the icon
                if (iconUri != null && iconUri.Uri != null)
                {
                    // Records the URI string as the icon key before loading. The loader's
                    // default-icon step may then replace it with the default resource's key when
                    // that resource exists.
                    tabInfo.IconKey = iconUri.Uri.OriginalString;
                }

                // Create an ImageSource from a given URI
                CreateIconSourceAsync(iconUri, tabInfo);                
            }

            return null;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Runs after Convert has already returned. Only icons of the Http type are loaded, and any
        /// other URI type leaves the tab without an image source.
        /// </summary>
        private async void CreateIconSourceAsync(NodeIconUri iconUri, TabModel currentTabModel)
        {
            if (iconUri != null &&
                iconUri.Type == NodeIconType.Http)
            {
                // set the default icon
                currentTabModel.IconBrush = CreateDefaultIcon(currentTabModel);

                // asynchronously load the icon from the server
                using (WebUtil.ResponseData response = await WebUtil.SendHttpRequestAsync(iconUri.Uri.AbsoluteUri,
                    App.FederatedRuntime.ActivePrimaryConnection, "GET", false, null, false, 60000, false))
                {
                    // An unsuccessful response or an empty body is treated as a failed icon.
                    if (response.IsSuccessful && response.ContentLength > 0)
                    {
                        try
                        {
                            Stream responseStream = response.GetContentStream();
                            // Rewinds the stream before decoding, because the bitmap reads from
                            // the current position.
                            responseStream.Position = 0;

                            BitmapImage tabIcon = new BitmapImage();
                            tabIcon.BeginInit();

                            // OnLoad decodes the whole stream during EndInit, so the image stays
                            // usable after the using block disposes the response.
                            tabIcon.CacheOption = BitmapCacheOption.OnLoad;

                            // Decoding straight to 16x16 keeps only tab-sized pixels in memory.
                            tabIcon.DecodePixelHeight = 16;
                            tabIcon.DecodePixelWidth = 16;
                            
                            tabIcon.StreamSource = responseStream;
                            responseStream.Flush();
                            tabIcon.EndInit();
                            
                            // cache & provide runtime icon
                            currentTabModel.IconSource = tabIcon;
                            // Clearing the brush lets the loaded image take the place of the
                            // default icon.
                            currentTabModel.IconBrush = null;
                        }
                        catch (Exception)
                        {
                            // A decode failure marks this URI invalid on the node's icon list.
                            currentTabModel.NavigationContext.Node.IconUris.InvalidateIconUri(iconUri.Uri.AbsoluteUri);
                        }
                    }
                    else
                    {
                        currentTabModel.NavigationContext.Node.IconUris.InvalidateIconUri(iconUri.Uri.AbsoluteUri);
                    }
                }

                // notify the icon is changed (either default icon or loaded icon)
                currentTabModel.RefreshPropery("IconPath");
            }
        }

        /// <summary>
        /// On a resource hit, the key is recorded as the tab's IconKey and the resource is returned
        /// as a Brush. On a miss, null is returned and IconKey is left unchanged.
        /// </summary>
        private Brush CreateBrushIcon(string key, TabModel tabModel)
        {
            if (Application.Current.Resources.Contains(key))
            {
                tabModel.IconKey = key;
                return Application.Current.Resources[key] as Brush;
            }
            return null;
        }

        private Brush CreateDefaultIcon(TabModel tabModel)
        {
            NodeIconUri defaultIconUri = tabModel.NavigationContext.Node.IconUris.GetIconUriByType(NodeIconType.Default);
            // Falls back to a fixed resource key when the node has no icon URI of the Default
            // type.
            string iconKeyForDefault = (defaultIconUri != null ? defaultIconUri.Uri.OriginalString : "application16x16");
            return CreateBrushIcon(iconKeyForDefault, tabModel);
        }

    }
}
