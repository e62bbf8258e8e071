using System;
using System.Windows;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.DragDrop.DragDropManager
{
    /// <summary>
    /// Base of the drop targets (the tab strip): the element that takes drops, the data format it
    /// accepts, the feedback shown while dragging over it. A subclass does the drop.
    /// </summary>
    internal abstract class DropTargetManager : IDropTargetManager, IDisposable
    {
        public UIElement TargetUIObject { get; set; }

        public UIElement CurrentFeedbackUI { get; set; }

        public string Format { get; set; } = "BaseFormat";

        /// <summary>Only data of the accepted format can be dropped.</summary>
        public virtual bool IsValidDataObject(IDataObject obj) => obj != null && obj.GetDataPresent(Format);

        /// <summary>The element dragged, stored in the data under the accepted format.</summary>
        protected FrameworkElement ExtractElement(IDataObject obj) => ExtractElement(obj, Format);

        /// <summary>An element stored in the data under a format (the source also stores its feedback element).</summary>
        protected FrameworkElement ExtractElement(IDataObject obj, string format) =>
            obj != null && obj.GetDataPresent(format) ? obj.GetData(format) as FrameworkElement : null;

        public abstract bool OnDropCompleted(IDataObject obj, Point dropPoint);

        public abstract void OnDragOver(Point dragPosition, Point offsetPoint, UIElement draggedUi);

        public abstract UIElement GetVisualFeedback(IDataObject obj);

        public abstract UIElement GetTopContainer();

        public abstract Cursor GetMouseCursorForEffect(DragDropEffects effects);

        public virtual void OnGiveFeedbackTarget()
        {
        }

        public virtual void OnDragEnter()
        {
        }

        /// <summary>Leaving the target drops the feedback.</summary>
        public virtual void OnDragLeave()
        {
            CurrentFeedbackUI = null;
        }

        public virtual void Dispose()
        {
            TargetUIObject = null;
            CurrentFeedbackUI = null;
        }
    }
}
