/*
 * Puts a DataTip on an element's adorner layer by making the tip the adorner's single visual
 * child. During measure, the tip is measured against the constraint and the adorner claims that
 * whole constraint. During arrange, the tip is placed outside the element, above it or below it,
 * from the element's and the tip's desired sizes, according to the tip's Placement.
 */
using System.Windows.Documents;
using System.Windows;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.Adorners
{
    class MessagePopupAdorner : Adorner
    {
        private DataTip _messagePopUp;
        private AdornerLayer _adornerLayer;
        /// <summary>
        /// WPF renders and hit-tests only the children reported through VisualChildrenCount and
        /// GetVisualChild, which both read this collection.
        /// </summary>
        private VisualCollection _visualChildren;

        public MessagePopupAdorner(UIElement adornedElement, DataTip popUpControl, AdornerLayer alayer)
            : base(adornedElement)
        {
            _messagePopUp = popUpControl;
            _adornerLayer = alayer;
            _visualChildren = new VisualCollection(this);
            _visualChildren.Add(_messagePopUp);
        }

        /// <summary>
        /// The tip must be measured here; otherwise its DesiredSize would still be empty when
        /// ArrangeOverride uses it.
        /// </summary>
        protected override Size MeasureOverride(Size constraint)
        {
            _messagePopUp.Measure(constraint);
            return constraint;
        }

        protected override int VisualChildrenCount
        {
            get { return _visualChildren.Count; }
        }

        protected override Visual GetVisualChild(int index)
        {
            return _visualChildren[index];
        }

        /// <summary>
        /// Example with an element of 200 by 40 and a tip of 120 by 30: BottomLeft puts the tip at
        /// (0,40), BottomRight at (80,40) and BottomCenter at (40,40). A tip wider than the element
        /// gets a negative x for Right and Center placements, for example x = -25 when centering a
        /// tip 250 wide, so it overhangs the element on the left.
        /// </summary>
        protected override Size ArrangeOverride(Size finalSize)
        {
            switch (_messagePopUp.Placement)
            {
                case PlacementMode.BottomLeft:
                    {
                        _messagePopUp.Arrange(new Rect(0, AdornedElement.DesiredSize.Height, _messagePopUp.DesiredSize.Width, _messagePopUp.DesiredSize.Height));
                        break;
                    }
                case PlacementMode.BottomRight:
                    {
                        _messagePopUp.Arrange(new Rect(AdornedElement.DesiredSize.Width - _messagePopUp.DesiredSize.Width, AdornedElement.DesiredSize.Height, _messagePopUp.DesiredSize.Width, _messagePopUp.DesiredSize.Height));
                        break;
                    }
                case PlacementMode.BottomCenter:
                    {
                        _messagePopUp.Arrange(new Rect((AdornedElement.DesiredSize.Width - _messagePopUp.DesiredSize.Width) / 2, AdornedElement.DesiredSize.Height, _messagePopUp.DesiredSize.Width, _messagePopUp.DesiredSize.Height));
                        break;
                    }
                case PlacementMode.TopLeft:
                    {
                        // Top placements end flush with the element's top edge: a tip 30 high
                        // starts at y = -30.
                        _messagePopUp.Arrange(new Rect(0, -_messagePopUp.DesiredSize.Height, _messagePopUp.DesiredSize.Width, _messagePopUp.DesiredSize.Height));
                        break;
                    }
                case PlacementMode.TopRight:
                    {
                        _messagePopUp.Arrange(new Rect(AdornedElement.DesiredSize.Width - _messagePopUp.DesiredSize.Width, -_messagePopUp.DesiredSize.Height, _messagePopUp.DesiredSize.Width, _messagePopUp.DesiredSize.Height));
                        break;
                    }
                case PlacementMode.TopCenter:
                    {
                        _messagePopUp.Arrange(new Rect((AdornedElement.DesiredSize.Width - _messagePopUp.DesiredSize.Width) / 2, -_messagePopUp.DesiredSize.Height, _messagePopUp.DesiredSize.Width, _messagePopUp.DesiredSize.Height));
                        break;
                    }
                // All six PlacementMode values are handled above, so this branch runs only for a
                // value cast from outside the enum, and the tip then stays unarranged.
                default:
                    break;
            }
            return finalSize;

        }

        public UIElement MessagePopUp
        {
            get { return _messagePopUp; }
        }



    }
}
