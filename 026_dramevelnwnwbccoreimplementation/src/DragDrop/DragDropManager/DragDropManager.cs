using System;
using System.Windows;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.DragDrop.DragDropManager
{
    /// <summary>
    /// The drag-and-drop engine. A registered drag source starts a drag when the mouse moves far enough with the left
    /// button down on an element its manager can drag; its manager becomes the current drag source. Registered drop targets
    /// hand the enter, over, leave and drop steps of data they accept to their manager. WPF's DoDragDrop carries the data, also
    /// between the shell windows.
    /// </summary>
    internal static class DragDropManager
    {
        private static FrameworkElement _pressedElement;
        private static Point _pressedAt;
        private static IDropTargetManager _targetUnderMouse;
        private static IDropTargetManager _lastTarget;
        private static bool? _dropCompleted;

        /// <summary>
        /// The source of the drag in progress, or of the last one: it stays set after the drop, since a drop target may move
        /// the dropped element later (on the UI thread) and reads the source then.
        /// </summary>
        internal static IDragSourceManager CurrentDragSourceManager { get; private set; }

        internal static void RegisterDragSource(UIElement source, IDragSourceManager manager)
        {
            source.PreviewMouseLeftButtonDown += (sender, e) =>
            {
                _pressedElement = manager.IsDragDropAllowed ? manager.TryGetDraggable(e.OriginalSource as UIElement) : null;
                if (_pressedElement != null)
                {
                    _pressedAt = e.GetPosition(_pressedElement);
                }
            };
            source.PreviewMouseLeftButtonUp += (sender, e) => _pressedElement = null;
            source.PreviewMouseMove += (sender, e) =>
            {
                FrameworkElement pressed = _pressedElement;
                if (pressed == null || e.LeftButton != MouseButtonState.Pressed)
                {
                    return;
                }

                Vector moved = e.GetPosition(pressed) - _pressedAt;
                if (Math.Abs(moved.X) < SystemParameters.MinimumHorizontalDragDistance && Math.Abs(moved.Y) < SystemParameters.MinimumVerticalDragDistance)
                {
                    return;
                }

                _pressedElement = null;
                if (manager.IsDraggable(pressed))
                {
                    DoDrag(source, manager, pressed);
                }
            };
            source.GiveFeedback += (sender, e) =>
            {
                if (CurrentDragSourceManager != manager || !manager.IsDragging)
                {
                    return;
                }

                manager.OnGiveFeedbackSource();
                _lastTarget?.OnGiveFeedbackTarget();
                Cursor cursor = _targetUnderMouse != null ? _targetUnderMouse.GetMouseCursorForEffect(e.Effects) : manager.GetMouseCursorForEffect(e.Effects);
                if (cursor != null)
                {
                    e.UseDefaultCursors = false;
                    Mouse.SetCursor(cursor);
                    e.Handled = true;
                }
            };
        }

        internal static void RegisterDropTarget(UIElement target, IDropTargetManager manager)
        {
            manager.TargetUIObject = target;
            target.AllowDrop = true;
            target.DragEnter += (sender, e) =>
            {
                if (Accept(manager, e))
                {
                    _targetUnderMouse = _lastTarget = manager;
                    manager.OnDragEnter();
                }
            };
            target.DragOver += (sender, e) =>
            {
                if (Accept(manager, e))
                {
                    _targetUnderMouse = _lastTarget = manager;
                    object offset = e.Data.GetData("OffsetPoint");
                    manager.OnDragOver(e.GetPosition(target), offset is Point ? (Point)offset : new Point(), manager.CurrentFeedbackUI ?? manager.GetVisualFeedback(e.Data));
                }
            };
            target.DragLeave += (sender, e) =>
            {
                if (_targetUnderMouse == manager)
                {
                    _targetUnderMouse = null;
                    manager.OnDragLeave();
                }
            };
            target.Drop += (sender, e) =>
            {
                if (Accept(manager, e))
                {
                    _targetUnderMouse = null;
                    _lastTarget = manager;
                    _dropCompleted = manager.OnDropCompleted(e.Data, e.GetPosition(target));
                    e.Effects = _dropCompleted == true ? e.Effects : DragDropEffects.None;
                }
            };
        }

        /// <summary>Only data of the target's format can be dropped; it is moved when the source allows that, else copied.</summary>
        private static bool Accept(IDropTargetManager manager, DragEventArgs e)
        {
            bool valid = manager.IsValidDataObject(e.Data);
            e.Effects = !valid ? DragDropEffects.None
                : (e.AllowedEffects & DragDropEffects.Move) != 0 ? DragDropEffects.Move : e.AllowedEffects & DragDropEffects.Copy;
            e.Handled = true;
            return valid;
        }

        private static void DoDrag(UIElement source, IDragSourceManager manager, FrameworkElement dragged)
        {
            Point offset = _pressedAt;
            manager.SourceUIObject = source;
            CurrentDragSourceManager = manager;
            _targetUnderMouse = _lastTarget = null;
            _dropCompleted = null;
            DragDropEffects effects = DragDropEffects.None;
            DataObject data = null;
            manager.StartDrag(dragged, manager.SupportedEffects);
            try
            {
                data = manager.CreateDataObject(dragged, true, offset);
                effects = System.Windows.DragDrop.DoDragDrop(dragged, data, manager.SupportedEffects);
            }
            finally
            {
                // The drop target's element goes along, so the source knows where its element went.
                manager.EndDrag(dragged, effects, offset, data, _dropCompleted == true ? _lastTarget?.TargetUIObject : null,
                    _dropCompleted.HasValue ? !_dropCompleted.Value : (bool?)null);
                _targetUnderMouse = _lastTarget = null;
            }
        }
    }
}
