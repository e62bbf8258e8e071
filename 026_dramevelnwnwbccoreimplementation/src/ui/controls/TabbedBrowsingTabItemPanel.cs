using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Panel that displays its children as tabs along the horizontal axis.
    /// </summary>
    public class TabbedBrowsingTabItemPanel : AnimatingItemPanel
    {
        /// <summary>
        /// Available width of the panel.
        /// </summary>
        /// <remarks>
        /// It's used to know when we have to shrink tabs
        /// </remarks>
        public static readonly DependencyProperty AvailableWidthProperty = DependencyProperty.Register("AvailableWidth", typeof(double), typeof(TabbedBrowsingTabItemPanel), new UIPropertyMetadata(0.0));

        /// <summary>
        /// The parent templated control.
        /// </summary>
        public static readonly DependencyProperty TemplatedParentControlProperty
            = DependencyProperty.Register("TemplatedParentControl",
                                          typeof(Control), typeof(TabbedBrowsingTabItemPanel),
                                          new UIPropertyMetadata(null));

        /// <summary>
        /// Defines whether the ovewflow is visible.
        /// </summary>
        public static readonly DependencyProperty OverflowVisibleProperty = DependencyProperty.RegisterAttached("OverflowVisible", typeof(Visibility), typeof(TabbedBrowsingTabItemPanel), new UIPropertyMetadata(Visibility.Collapsed));

        public static readonly DependencyProperty LeftOverflowVisibleProperty = DependencyProperty.RegisterAttached("LeftOverflowVisible", typeof(Visibility), typeof(TabbedBrowsingTabItemPanel), new UIPropertyMetadata(Visibility.Collapsed));

        /// <summary>
        /// Indicates if Template has already been applied.
        /// </summary>
        private bool m_appliedTemplate = false;

        /// <summary>
        /// Indicates if panel has been arranged at least once.
        /// </summary>
        private bool m_arrangedOnce = false;

        /// <summary>
        /// Double animation used to animate item opacity.
        /// </summary>
        private DoubleAnimation m_itemOpacityAnimation;

        /// <summary>
        /// Called when a child is added or removed.
        /// </summary>
        protected override void OnVisualChildrenChanged(DependencyObject visualAdded, DependencyObject visualRemoved)
        {
            // Runs on every add and remove, so the "FirstTab" name always moves to the current
            // first non-null child and is cleared from all others. Children are cast without a
            // check, so each must be a FrameworkElement.
            base.OnVisualChildrenChanged(visualAdded, visualRemoved);
            UIElementCollection childrenCollection = Children;
            int i, numChildren = childrenCollection.Count;
            bool firstTabFound = false;

            //Set the name to “FirstTab” for the TabItem being displayed as the first item in the panel.
            for (i = 0; i < numChildren; ++i)
            {
                if (childrenCollection[i] != null)
                {
                    if (!firstTabFound)
                    {
                        ((FrameworkElement)childrenCollection[i]).Name = "FirstTab";
                        firstTabFound = true;
                    }
                    else
                    {
                        ((FrameworkElement)childrenCollection[i]).Name = "";
                    }
                }
            }
        }

        /// <summary>
        /// Available width of the panel.
        /// </summary>
        /// <remarks>
        /// It's used to know when we have to shrink tabs
        /// </remarks>
        public double AvailableWidth
        {
            get { return (double)GetValue(AvailableWidthProperty); }
            set { SetValue(AvailableWidthProperty, value); }
        }

        /// <summary>
        /// The parent templated control.
        /// </summary>
        public Control TemplatedParentControl
        {
            get { return (Control)GetValue(TemplatedParentControlProperty); }
            set { SetValue(TemplatedParentControlProperty, value); }
        }

        /// <summary>
        /// Getter for OverflowVisibleProperty.
        /// </summary>
        public static Visibility GetOverflowVisible(DependencyObject obj)
        {
            return (Visibility)obj.GetValue(OverflowVisibleProperty);
        }

        /// <summary>
        /// Setter for OverflowVisibleProperty.
        /// </summary>
        public static void SetOverflowVisible(DependencyObject obj, Visibility value)
        {
            obj.SetValue(OverflowVisibleProperty, value);
        }
        /// <summary>
        /// Getter for left overflow visible
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static Visibility GetLeftOverflowVisible(DependencyObject obj)
        {
            return (Visibility)obj.GetValue(LeftOverflowVisibleProperty);
        }
        /// <summary>
        /// Setter for left overflow visible
        /// </summary>
        /// <param name="obj"></param>
        /// <param name="value"></param>
        public static void SetLeftOverflowVisible(DependencyObject obj, Visibility value)
        {
            obj.SetValue(LeftOverflowVisibleProperty, value);
        }

        /// <summary>
        /// Arrange child items into the panel.
        /// </summary>
        protected override Size ArrangeOverride(Size arrangeSize)
        {
            // Lays the tabs out in one row of equal slots, keeps the current scroll offset,
            // scrolls the selected tab into view and sets the overflow markers. The slot width
            // math must match MeasureOverride.
            UIElementCollection childrenCollection = Children;
            bool animationsAllowed = App.Current.IsTabAnimationAllowed;
            double w = arrangeSize.Width;
            Rect r = new Rect(arrangeSize);
            double childWidth = 0;
            int numChildren = childrenCollection.Count;
            double availableWidth = AvailableWidth;
            List<Rect> listChildRects; 

            // An infinite AvailableWidth falls back to the arrange width. The default of 0 is
            // kept, and then every tab ends up at MinWidth.
            if (double.IsInfinity(availableWidth))
                availableWidth = arrangeSize.Width;

            if (childrenCollection.Count > 0 && !double.IsInfinity(availableWidth))
            {
                //Calculate the average width for each TabItem.
                double availableSizeForChildren = 0;
                double childPrefferedWidth = 0;
                listChildRects = new List<Rect>(this.Children.Count);
                Rect tabItemSelectedRect = new Rect();
                int i = 0;
                foreach (FrameworkElement child in childrenCollection)
                {
                    // Sums the horizontal margins of all tabs. The tab at the drop-in index is
                    // counted twice, so the placeholder slot gets a margin too.
                    availableSizeForChildren += child.Margin.Left + child.Margin.Right;
                    if (i == _dropInIndex)
                    {
                        availableSizeForChildren += child.Margin.Left + child.Margin.Right;
                    }
                    ++i;
                }

                // A drop-in placeholder takes a share like a tab. Example: 600 available and four
                // tabs with 2+2 margins give floor((600-16)/4) = 146. With a drop-in at index 1 it
                // is floor((600-20)/5) = 116.
                numChildren = _dropInIndex != -1 ? childrenCollection.Count + 1 : childrenCollection.Count;
                childPrefferedWidth = Math.Floor((availableWidth - availableSizeForChildren) / numChildren);
                // Min and max width are read from the first tab only and applied to every tab.
                double tabMaxWidth = ((FrameworkElement)childrenCollection[0]).MaxWidth;
                double tabMinWidth = ((FrameworkElement)childrenCollection[0]).MinWidth;
                arrangeSize.Width = 0;
                i = 0;
                numChildren = childrenCollection.Count;
                // Starts the row at the first tab's current offset, measured at its margin edge,
                // so a scrolled row stays scrolled between arranges. Only a negative offset is
                // kept, and with a single tab the row starts at 0.
                if (childrenCollection[0] != null && numChildren > 1)
                {
                    // Keep the current horizontal offset of the first tab
                    GeneralTransform firstChildTransform = childrenCollection[0].TransformToAncestor(this);
                    Point firstChildPosition = firstChildTransform.Transform(
                        new Point((childrenCollection[0] as FrameworkElement).Margin.Left * -1, 0));

                    if (firstChildPosition.X < 0)
                    {
                        r.X = firstChildPosition.X;
                    }
                }

                for (; i < numChildren; i++)
                {
                    FrameworkElement child;

                    child = childrenCollection[i] as FrameworkElement;
                    if (child != null)
                    {
                        if (child.Visibility == Visibility.Collapsed)
                        {
                            // Collapsed tabs are made visible again, so every tab gets a slot.
                            child.Visibility = Visibility.Visible;
                        }
                        // childWidth still holds the previous tab's slot width, which is 0 for the
                        // first tab.
                        r.X += childWidth;

                        double desiredChildWidth = childPrefferedWidth + child.Margin.Left + child.Margin.Right;
                        // MinWidth wins over the even share, and MaxWidth then caps the slot width
                        // including margins.
                        double minChildWidth = tabMinWidth + child.Margin.Left + child.Margin.Right;

                        // At least allow child to be minWidth including margins
                        if (desiredChildWidth < minChildWidth)
                            childWidth = minChildWidth;
                        else
                            childWidth = desiredChildWidth > tabMaxWidth ? tabMaxWidth : desiredChildWidth;

                        arrangeSize.Width += childWidth;
                        // At the drop-in index one extra slot is added to the total and the tab is
                        // moved right. This leaves a gap in front of it where the dropped tab
                        // would go.
                        if (i == _dropInIndex)
                        {
                            arrangeSize.Width += childWidth;
                            r.X += childWidth;
                        }

                        r.Width = childWidth;
                        r.Height = Math.Max(arrangeSize.Height, child.DesiredSize.Height);
                        if (child is TabItem && (child as TabItem).IsSelected)
                        {
                            tabItemSelectedRect = r;
                        }
                        listChildRects.Add(r);
                    }
                }

                /*The next block of code will handle the case when first one is selected and it's bigger than the rest visible section
                 or the last one is selected and it's bigger than the section visible.*/
                if (tabItemSelectedRect.IsEmpty == false)
                {
                    // If the selected tab runs past the right edge, every tab shifts left by the
                    // overhang, plus 15 unless it is the last tab, so part of the next tab shows.
                    // Example: selected at X 500 with width 150 and 600 available shifts by 50 +
                    // 15 = 65. A zero AvailableWidth skips this.
                    if (tabItemSelectedRect.X + tabItemSelectedRect.Width > availableWidth && availableWidth != 0)
                    {
                        double difference = tabItemSelectedRect.X + tabItemSelectedRect.Width - availableWidth;
                        int counter = 0;

                        // Equal X identifies the last tab.
                        if (tabItemSelectedRect.X != listChildRects[numChildren - 1].X)
                            difference += 15;

                        for (; counter < numChildren; counter++)
                        {
                            listChildRects[counter] = new Rect
                            ((listChildRects[counter].X - difference),
                            listChildRects[counter].Y,
                            listChildRects[counter].Width,
                            listChildRects[counter].Height);
                        }
                    }
                    else if (tabItemSelectedRect.X < 0)
                    {
                        // If the selected tab starts left of the panel, everything shifts right by
                        // -X, plus 15 unless it is the first tab. X = -40 gives a shift of 55.
                        double difference = tabItemSelectedRect.X;
                        int counter = 0;

                        if (tabItemSelectedRect.X != listChildRects[0].X)
                            difference -= 15;

                        for (; counter < numChildren; counter++)
                        {
                            listChildRects[counter] = new Rect
                            ((listChildRects[counter].X - difference),
                            listChildRects[counter].Y,
                            listChildRects[counter].Width,
                            listChildRects[counter].Height);
                        }
                    }

                    /* if the last list child Rect +  its width is not equal to available width,
                     * the tabItems are not aligned in a proper way
                     */
                    if ((listChildRects[numChildren - 1].X + listChildRects[numChildren - 1].Width) < availableWidth)
                    {
                        /* arrangeSize is the total width occupied by the tabItems. 
                         * if total width < available width, then scroll left by the space available
                         * else if the X of the first list is > 0, then scroll left by the difference
                         * else we have tabItems partially hidden. Indicate the overflow and do nothing.
                         */
                        if (arrangeSize.Width >= availableWidth)
                        {
                            // The row is at least as wide as the panel but ends short of its right
                            // edge. The difference is negative, so this shifts right until the
                            // last tab ends exactly at the right edge.
                            double difference = listChildRects[numChildren - 1].X + listChildRects[numChildren - 1].Width - availableWidth;

                            for (int counter = 0; counter < numChildren; counter++)
                            {
                                listChildRects[counter] = new Rect
                                ((listChildRects[counter].X - difference),
                                listChildRects[counter].Y,
                                listChildRects[counter].Width,
                                listChildRects[counter].Height);

                            }
                        }
                        else if (listChildRects[0].X < 0)
                        {
                            // The row fits the panel but is still scrolled, so it moves back until
                            // the first tab starts at 0.
                            double difference = listChildRects[0].X;

                            for (int counter = 0; counter < numChildren; counter++)
                            {
                                listChildRects[counter] = new Rect
                                ((listChildRects[counter].X - difference),
                                listChildRects[counter].Y,
                                listChildRects[counter].Width,
                                listChildRects[counter].Height);
                            }
                        }

                    }
                }

                if (TemplatedParentControl != null)
                {
                    // The markers go on the templated parent so its template can bind them. The
                    // right marker shows while the last tab ends past AvailableWidth, and the left
                    // one while the first tab starts before 0.
                    SetOverflowVisible(TemplatedParentControl, (listChildRects[numChildren - 1].X + listChildRects[numChildren - 1].Width > availableWidth ? Visibility.Visible : Visibility.Collapsed));
                    SetLeftOverflowVisible(TemplatedParentControl, listChildRects[0].X < 0 ? Visibility.Visible : Visibility.Collapsed);
                }

                //"i" is the index of the element. Apply the corresponding tab position for each element.
                for (i = 0; i < numChildren; ++i)
                {
                    FrameworkElement child = childrenCollection[i] as FrameworkElement;
                    if (child != null)
                    {
                        // Only when tab animation is allowed does placement go through the base
                        // panel's ArrangeChild. Otherwise tabs are put straight into their slots.
                        if (animationsAllowed)
                        {
                            ArrangeChild(child, listChildRects[i]);
                        }
                        else
                        {
                            child.Arrange(listChildRects[i]);
                        }
                    }
                }

                // If we're in the mode of rendering a drop-in location, make sure that we consider that to
                // be part of the desired arrange size of this panel.
                // This will prevent the scrolling from being interrupted as the drop is
                // being dragged back and forth.
                if (_dropInIndex == numChildren)
                {
                    arrangeSize.Width += childWidth;
                }

                // From now on ProcessNewChild fades new tabs in. Tabs present at the first arrange
                // do not animate.
                m_arrangedOnce = true;

                // The reported width never exceeds AvailableWidth. Hidden tabs are reached through
                // the offsets and the overflow markers instead.
                if (arrangeSize.Width > availableWidth)
                    arrangeSize.Width = availableWidth;

                return arrangeSize;
            }
            else
            {
                // If there are no children, just return zero-size 
                // If we're in an unconstrained scenario 
                if (arrangeSize.Width == Double.PositiveInfinity ||
                    arrangeSize.Height == Double.PositiveInfinity)
                {
                    // This mirrors MeasureOverride: an unconstrained empty panel reports zero.
                    return new Size();
                }
                else
                {
                    return arrangeSize;  // quit with no children 
                }
            }
        }

        /// <summary>
        /// Measures the desired size for this panel and its children.
        /// </summary>
        /// <param name="constraint">The size to layout the panel in.</param>
        /// <returns></returns>
        protected override Size MeasureOverride(Size constraint)
        {
            // This uses the same slot width computation as ArrangeOverride. The two must stay in
            // step, or tabs are measured at one width and arranged at another.
            UIElementCollection childrenCollection = Children;
            Rect r = new Rect(constraint);

            double childWidth = 0;
            int numChildren = childrenCollection.Count;
            double availableWidth = AvailableWidth;

            if (double.IsInfinity(availableWidth))
                availableWidth = constraint.Width;

            if (childrenCollection.Count > 0 && !double.IsInfinity(availableWidth))
            {
                //Calculate the average width for each TabItem.
                double availableSizeForChildren = 0;
                double childPrefferedWidth = 0;
                int i = 0;
                foreach (FrameworkElement child in childrenCollection)
                {
                    availableSizeForChildren += child.Margin.Left + child.Margin.Right;
                    if (i == _dropInIndex)
                    {
                        availableSizeForChildren += child.Margin.Left + child.Margin.Right;
                    }
                    ++i;
                }
                numChildren = _dropInIndex != -1 ? childrenCollection.Count + 1 : childrenCollection.Count;
                childPrefferedWidth = Math.Floor((availableWidth - availableSizeForChildren) / numChildren);
                double tabMaxWidth = ((FrameworkElement)childrenCollection[0]).MaxWidth;
                double tabMinWidth = ((FrameworkElement)childrenCollection[0]).MinWidth;
                constraint.Width = 0;
                i = 0;
                numChildren = childrenCollection.Count;
                for (; i < numChildren; ++i)
                {
                    FrameworkElement child = childrenCollection[i] as FrameworkElement;
                    if (child != null)
                    {

                        double desiredChildWidth = childPrefferedWidth + child.Margin.Left + child.Margin.Right;
                        double minChildWidth = tabMinWidth + child.Margin.Left + child.Margin.Right;

                        // Enforce the min and max widths on tabs
                        if (desiredChildWidth < minChildWidth)
                            childWidth = minChildWidth;
                        else
                            childWidth = desiredChildWidth > tabMaxWidth ? tabMaxWidth : desiredChildWidth;


                        // Each tab is measured at its slot width and the full constraint height.
                        child.Measure(new Size(childWidth, constraint.Height));
                    }
                    constraint.Width += childWidth;
                    if (i == _dropInIndex)
                    {
                        constraint.Width += childWidth;
                    }
                }

                // If we're in the mode of rendering a drop-in location, make sure that we consider that to
                // be part of the desired size of this panel.
                // This will prevent the scrolling from being interrupted as the drop is
                // being dragged back and forth.
                if (_dropInIndex == numChildren)
                {
                    constraint.Width += childWidth;
                }

                // Unlike ArrangeOverride, the desired width is not capped at AvailableWidth.
                // Example: ten tabs with MinWidth 100 and no margins in 600 give a desired width
                // of 1000.
                return constraint;
            }
            else
            {
                // If we're in an unconstrained scenario 
                if (constraint.Width == Double.PositiveInfinity ||
                    constraint.Height == Double.PositiveInfinity)
                {
                    // WPF rejects an infinite desired size, so an unconstrained empty panel
                    // reports zero.
                    return new Size();
                }
                else
                {
                    return constraint;
                }
            }
        }

        /// <summary>
        /// Allows the panel to control where a newly added child will take its animation from, or if
        /// it should have an animation taken to it.
        /// </summary>
        /// <param name="child">Child object involved</param>
        /// <param name="providedBounds">Space provided by layout panel for child</param>
        /// <returns>Point where child animation should begin from</returns>
        protected override Point ProcessNewChild(UIElement child, Rect providedBounds)
        {
            // Before the first arrange, new children appear in place without animation.
            Point startLocation = providedBounds.Location;

            if (m_arrangedOnce)
            {
                // Do we need to set up an animation used on new items to fade them in??
                if (m_itemOpacityAnimation == null)
                {
                    // One frozen animation is shared by all new tabs. It has no To value, so
                    // opacity rises from 0 to the tab's own opacity value over 0.3 seconds.
                    m_itemOpacityAnimation = new DoubleAnimation();
                    m_itemOpacityAnimation.From = 0.0;
                    m_itemOpacityAnimation.Duration = new Duration(TimeSpan.FromSeconds(0.3));
                    m_itemOpacityAnimation.Freeze();
                }

                // Start animation for fading in; set up "from" point so that there is a "drop" feel as it fades in
                child.BeginAnimation(UIElement.OpacityProperty, m_itemOpacityAnimation);
                // Subtracting a negative height moves the start down. Bounds at Y 0 with height 30
                // start the move at Y 30.
                startLocation -= new Vector(0, -providedBounds.Height);
            }

            return startLocation;
        }

        /// <summary>
        /// -1 means no drop-in. A value equal to the child count places the placeholder after the
        /// last tab.
        /// </summary>
        private int _dropInIndex = -1;

        internal void VisualizeDropInPlace(int indexToDropIn, bool updateLayout)
        {
            // Layout is invalidated only when the index changes, so repeated calls during a drag
            // do not relayout. With updateLayout false, invalidation is left to the caller.
            if (indexToDropIn != _dropInIndex)
            {
                _dropInIndex = indexToDropIn;
                if (updateLayout)
                {
                    InvalidateMeasure();
                    InvalidateVisual();
                }
            }
        }

        internal void RemoveDropInVisualization(bool updateLayout)
        {
            // Layout is invalidated only if a placeholder was shown.
            bool hadDropIn = _dropInIndex != -1;
            _dropInIndex = -1;
            if (updateLayout && hadDropIn)
            {
                InvalidateMeasure();
                InvalidateVisual();
            }
        }
    }
}
