/*
 * Splits drag and drop into a source contract and a target contract. The source side builds the
 * data object, reacts when a drag starts and ends, and decides which elements may be dragged. The
 * target side validates incoming data, follows enter, over and leave, and completes the drop at a
 * point. Each side declares a Format string and its own feedback visuals, top container and cursor
 * for each effect, and the two sides meet through IDataObject.
 */
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.DragDrop.DragDropManager
{
    internal interface IDragSourceManager
    {
        UIElement SourceUIObject
        {
            get;
            set;
        }
        string Format
        {
            get;
            set;
        }
        DragDropEffects SupportedEffects
        {
            get;
        }

        DataObject CreateDataObject(UIElement draggedElt, bool setByFormat, Point offsetpoint);
        /// <summary>
        /// dropCompleteFailed is nullable, so implementations must handle a third, unknown outcome
        /// besides true and false.
        /// </summary>
        void EndDrag(UIElement draggedObject, DragDropEffects finalEffects,Point iconOffset, IDataObject obj, object optional, bool? dropCompleteFailed);
        void StartDrag(UIElement draggedObject, DragDropEffects finalEffects);
        void OnGiveFeedbackSource();
        bool IsDraggable(UIElement dragElt);
        FrameworkElement TryGetDraggable(UIElement originalEventSource);
        UIElement GetVisualFeedback(IDataObject obj);
        UIElement GetTopContainer();
        System.Type DraggedUiType { get; set; }
        bool IsDragging { get; }
        bool IsDragDropAllowed { get; }

        System.Windows.Input.Cursor GetMouseCursorForEffect(DragDropEffects effects);       
    }

    internal interface IDropTargetManager
    {
        UIElement TargetUIObject
        {
            get;
            set;
        }

        UIElement CurrentFeedbackUI
        {
            get;
            set;
        }

        bool IsValidDataObject(IDataObject obj);
        void OnDragLeave();
        void OnDragEnter();
        bool OnDropCompleted(IDataObject obj, Point dropPoint);
        /// <summary>
        /// The offsetPoint and draggedUi arguments let the target position feedback relative to
        /// where the element was grabbed.
        /// </summary>
        void OnDragOver(Point dragPosition, Point offsetPoint, UIElement draggedUi);
        UIElement GetVisualFeedback(IDataObject obj);
        UIElement GetTopContainer();
       
        System.Windows.Input.Cursor GetMouseCursorForEffect(DragDropEffects effects);
        void OnGiveFeedbackTarget();
        string Format { get; set; }
        
    }
}
