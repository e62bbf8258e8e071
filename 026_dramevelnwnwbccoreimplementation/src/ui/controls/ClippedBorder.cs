using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Data;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
   /// <summary>
   /// A border of which the content / child will be clipped using OpacityMask
   /// Clipping using any strategy doesnt work, and sometimes shows funny effects 
   /// (ex. clipping the child inside border only, while using RenderTransform setter of the recttransform
   /// and by increasing/decreasing the clip region you can easily see the clipping of the border child element...)
   /// So we solve it by using a very simple trick.
   /// - use border (good for applying margin properties..)
   ///   -- create a masking canvas with same size of the border (ActualHeight etc.)
   ///   -- create a visual brush of the child of it, and apply it to the masking canvas OpacityMask property.
   ///   -- use that brush as opacity mask of the border, then assign this brush to actual border OpacityMask property.
   /// </summary>
   public class ClippedBorder : Border
    {
       public ClippedBorder()
           : base()
       {
          // The mask border follows this border's size and corner radius, so content outside the
          // rounded corners becomes transparent.
          Border myVisual = new Border();
          // Only the mask's alpha counts: opaque black shows the content, the empty area around
          // rounded corners hides it.
          myVisual.Background = Brushes.Black;
          myVisual.SnapsToDevicePixels = true;
          myVisual.SetBinding(Border.CornerRadiusProperty, new Binding("CornerRadius") { Mode = BindingMode.OneWay, Source = this });
          myVisual.SetBinding(Border.HeightProperty, new Binding("ActualHeight") { Mode = BindingMode.OneWay, Source = this });
          myVisual.SetBinding(Border.WidthProperty, new Binding("ActualWidth") { Mode = BindingMode.OneWay, Source = this });
          // Setting the mask in the constructor means any OpacityMask assigned later replaces the
          // clipping.
          base.OpacityMask = new VisualBrush(myVisual);
       }
    }
}
