namespace dramevel.nw.nwbc.core.implementation.DragDrop.DragDropManager
{
   // <summary>
   // The DragSourceManager is an abstract class used by the DragSource class.
   // Each DragSource, e.g. dramevel.nw.nwbc.core.implementation.tabstrip.NWBCTabStrip, can have its own implementation of a DragSourceManager
   // </summary>
   internal abstract class DragSourceManager : IDragSourceManager
   {
      private System.Windows.UIElement _sourceUiObject;

      #region abstract methods
      // <summary>
      // The DragSource calls this methods whenever a dragging begings. This method is used
      // by each DragSource to initiate the dragging process
      // </summary>
      // <param name="draggedObject">The object to be dragged</param>
      // <param name="finalEffects">The effects which will result from this drag</param>
      public abstract void StartDrag(
                             System.Windows.UIElement draggedObject, 
                             System.Windows.DragDropEffects finalEffects);

      // <summary>
      // The DragSource calls this methods whenever a dragging operation ends.
      // This method is used by each DragSource to finish the dragging process
      // </summary>
      // <param name="draggedObject">The object to be dragged</param>
      // <param name="finalEffects">The effects which will result from this drag</param>
      // <param name="offset">The offset to the mouse position where the drag started</param>
      // <param name="obj">The DataObject used for the drag</param>
      // <param name="optional">An optional argument</param>
      // <param name="dropCompleteFailed">
      // this flag indicates, that drop failed, because SapGui cannot handle drop of tabs, 
      // which are currently busy
      // </param>
      public abstract void EndDrag(
                             System.Windows.UIElement draggedObject, 
                             System.Windows.DragDropEffects finalEffects,
                             System.Windows.Point offset,
                             System.Windows.IDataObject obj,
                             object optional,
                             System.Nullable<bool> dropCompleteFailed);
      
      // <summary>
      // The DragSource can call this method to ask whether the object passed as argument
      // is supported by the DragSourceManager
      // </summary>
      // <param name="draggedObject">The object to be dragged</param>
      // <returns>
      // Indicates, whether the object is supported and can be dragged around
      // </returns>
      public abstract bool IsDraggable(System.Windows.UIElement draggedObject);
      
      // <summary>
      // Every UIElement can be placed into the UIElement which was passed to the 
      // DragDropService. In the case of the TabStrip, a container is an UITabGroup.
      // To identify the root Element of each container, this method can be called by
      // the DragSource. It depends on the DragSource's UI structure which element
      // can be passed in for identification purposes
      // </summary>
      // <returns>The root element</returns>
      public abstract System.Windows.UIElement GetTopContainer();
      
      // <summary>
      // The DragSource calls this method to generate the appropriate mouse cursor 
      // during the drag operation.
      // </summary>
      // <param name="effects">Describes the drag operation, for which a cursor is needed</param>
      // <returns>The mouse cursor</returns>
      public abstract System.Windows.Input.Cursor GetMouseCursorForEffect(System.Windows.DragDropEffects effects);

      // <summary>
      // This method is called by the DragSource in order to check,
      // whether the element chosen by the mouse click is allowed to be dragged.
      // The DragSource calls this method by passing the OriginalEventSource contained
      // in the event arguments of a MouseLeftButtonDown event of an element.
      // </summary>
      // <param name="originalEventSource">The event source to check</param>
      // <returns>The FrameworkElement to drag around, otherwise null</returns>
      public abstract System.Windows.FrameworkElement TryGetDraggable(System.Windows.UIElement originalEventSource);
      #endregion abstract methods

      public virtual System.Windows.UIElement SourceUIObject
      {
         get { return _sourceUiObject;  }
         set 
         {
            // add unloading handler of source ui object
            if (_sourceUiObject != value)
            {
               // Assigning the same instance again is ignored, so the Unloaded handler is added
               // once per change of source.
               _sourceUiObject = value;

               var source = _sourceUiObject as System.Windows.FrameworkElement;
               if (source != null)
               {
                  // The stored reference is dropped when the element unloads, and SourceUIObject
                  // then returns null.
                  source.Unloaded += OnFeUnloaded;
               }
            }
         }
      }
      
      private void OnFeUnloaded(object sender, System.Windows.RoutedEventArgs e)
      {
         System.Windows.FrameworkElement fe = sender as System.Windows.FrameworkElement;
         // The reference is cleared only if the unloaded element is still the current source. A
         // previously assigned element keeps its handler and must not clear a newer source.
         if (fe == _sourceUiObject)
         {
            _sourceUiObject = null;
         }
      }

      /// <summary>
      /// Changing Format after DataObjects exist means ExtractElement(obj) no longer finds the
      /// elements stored under the old key.
      /// </summary>
      private string _format = "BaseFormat";
      // <summary>
      // The DragSource can get its format from the DragSourceManager
      // </summary>
      public string Format
      {
         get { return _format; }
         set { _format = value;  }
      }

      // <summary>
      // the DragDropService can use this property to identify the effects supported by a specific
      // DragSource.
      // </summary>
      public virtual System.Windows.DragDropEffects SupportedEffects
      {
         get 
         {
            // Allows both Copy and Move unless a derived manager overrides it.
            return System.Windows.DragDropEffects.Copy | System.Windows.DragDropEffects.Move;
         }
      }

      // <summary>
      // this is the default implementation to create a simple DataObject.
      // can be overridden by super classes
      // </summary>
      // <param name="draggedUi">The object to be dragged around</param>
      public virtual System.Windows.DataObject CreateDataObject(System.Windows.UIElement draggedUi, bool setByFormat, System.Windows.Point offsetPoint)
      {
         System.Windows.DataObject dataObject = new System.Windows.DataObject();
         // With setByFormat false, the element is stored under the full name of the UIElement
         // type. ExtractElement(obj) cannot find it, but ExtractElement(obj, format) can when
         // given that name.
         if (!setByFormat)
         {
            dataObject.SetData(typeof(System.Windows.UIElement), draggedUi);
         } 
         else
         {
            dataObject.SetData(_format, draggedUi);
         }

         // The offset is stored under the literal key "OffsetPoint" in both branches, whichever
         // key the element was stored under.
         dataObject.SetData("OffsetPoint", offsetPoint);
         return dataObject;
      }

      private System.Type _draggedUiType = typeof(System.Windows.UIElement);

      public virtual System.Type DraggedUiType
      {
         get { return _draggedUiType;  }
         set { _draggedUiType = value;  }
      }

      /// <summary>
      /// This base class never changes the flag. Derived managers set and reset it around their own
      /// drag handling.
      /// </summary>
      protected bool _isDragging = false;

      public bool IsDragging
      {
         get { return _isDragging; }
      }
      
      // <summary>
      // This method can be used to extract the UIElement
      // from the DataObject in order to calculate the size of the related pop up window.
      // </summary>
      public virtual System.Windows.FrameworkElement ExtractElement(System.Windows.IDataObject obj)
      {
         // Returns null when the entry is missing or is not a FrameworkElement.
         return obj.GetData(_format) as System.Windows.FrameworkElement;
      }

      public virtual System.Windows.FrameworkElement ExtractElement(System.Windows.IDataObject obj, string format)
      {
         return obj.GetData(format) as System.Windows.FrameworkElement;
      }


      // <summary>
      // The DragDropService calls this method to generate a visual image of the UIElement which was set
      // by the DragSource while creating the DataObject. This visual image is displayed in the popup
      // window and moves along with the mouse pointer during the dragging.
      // </summary>
      // <param name="obj">The original DataObject used for the drag</param>
      // <returns>UIElement used as mouse feedback</returns>
      public virtual System.Windows.UIElement GetVisualFeedback(System.Windows.IDataObject obj)
      {
         // The element is read back under the current Format key, so the DataObject must have been
         // built with setByFormat true. An entry stored by type is not found here and leaves fe
         // null.
         System.Windows.FrameworkElement fe = ExtractElement(obj);

         // The bitmap size is taken from ActualWidth and ActualHeight, so the element must already
         // be laid out. At 96 DPI one pixel equals one device-independent unit, and the cast
         // truncates, so 120.7 x 24.4 gives a 120 x 24 bitmap.
         System.Windows.Media.Imaging.RenderTargetBitmap bmp = new System.Windows.Media.Imaging.RenderTargetBitmap
               ((System.Int32)fe.ActualWidth, (System.Int32)fe.ActualHeight,
               96, 96,    // 96 default
               System.Windows.Media.PixelFormats.Pbgra32);

         System.Windows.Media.DrawingVisual draw = new System.Windows.Media.DrawingVisual();

         using (System.Windows.Media.DrawingContext ctx = draw.RenderOpen())
         {
            // Stretch.None draws the element at its own size rather than scaling it to the
            // rectangle.
            System.Windows.Media.VisualBrush myBrush = new System.Windows.Media.VisualBrush(fe);
            myBrush.Stretch = System.Windows.Media.Stretch.None;
            System.Windows.Media.Pen blackPen = new System.Windows.Media.Pen(
                        System.Windows.Media.Brushes.Red, 1);
            ctx.DrawRectangle(myBrush, blackPen,
                              new System.Windows.Rect(0, 0, fe.ActualWidth, fe.ActualHeight));
         }
         // Rendering into a bitmap keeps a snapshot of the element at the moment the drag starts.
         // Freezing it makes the bitmap immutable and usable from other threads.
         bmp.Render(draw);
         bmp.Freeze();

         System.Windows.Controls.Image image = new System.Windows.Controls.Image();
         image.Width = fe.ActualWidth;
         image.Height = fe.ActualHeight;
         image.Stretch = System.Windows.Media.Stretch.None;
         // At 0.6 opacity, whatever lies under the pointer stays partly visible.
         image.Opacity = 0.6;
         image.SnapsToDevicePixels = true;
         image.Source = bmp;

         // The image is arranged by hand so that it has a render size before it is hosted
         // anywhere.
         image.Arrange(new System.Windows.Rect(
            new System.Windows.Size(fe.ActualWidth, fe.ActualHeight)));

         return image;
      }


      // <summary>
      // This method can be used to gain more control over the mouse feedback.
      // </summary>
      public virtual void OnGiveFeedbackSource()
      {
      }

      /// <summary>
      /// Registered without metadata, so the value is false until it is set explicitly.
      /// </summary>
      public static readonly System.Windows.DependencyProperty IsDraggedUIProperty =
                  System.Windows.DependencyProperty.RegisterAttached("IsDraggedUI",
                     typeof(bool), typeof(DragSourceManager));

      public static bool GetIsDraggedUI(System.Windows.DependencyObject depObj)
      {
         return (bool)depObj.GetValue(IsDraggedUIProperty);
      }

      public static void SetIsDraggedUI(System.Windows.DependencyObject depObj, bool value)
      {
         depObj.SetValue(IsDraggedUIProperty, value);
      }

      /// <summary>
      /// Always true here. A derived manager can override it to refuse dragging.
      /// </summary>
      public virtual bool IsDragDropAllowed { get { return true; } }
   }
}
