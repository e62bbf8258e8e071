/*
 * Menu item that replaces MenuItem's mouse-enter handling with a reduced version: it highlights
 * itself on every mouse enter and, only when it is not a generated item container, also applies
 * role-based highlighting and sets IsPressed if the left button is already held over it.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.speedbar
{
    public class SpeedMenuItem : MenuItem
    {
        /// <summary>
        /// Base OnMouseEnter is not called, so MenuItem's own mouse-enter behaviour does not run.
        /// </summary>
        protected override void OnMouseEnter(MouseEventArgs e)
        {
            MouseEnterHelper();
        }

        private void MouseEnterHelper()
        {
            // ItemsControlFromItemContainer gives null when this item is not a container generated
            // by an ItemsControl.
            ItemsControl parent = ItemsControlFromItemContainer(this);

            if (null == parent)
            {
                MenuItemRole role = Role;

                if ((role == MenuItemRole.TopLevelHeader) ||
                    (role == MenuItemRole.TopLevelItem) ||
                    (role == MenuItemRole.SubmenuHeader) ||
                    (role == MenuItemRole.SubmenuItem))
                {
                    MouseEnterInMenuMode(role);
                }

                UpdateIsPressed();
            }

            IsHighlighted = true;
        }

        private void UpdateIsPressed()
        {
            // Bounds are in local coordinates, matching Mouse.GetPosition(this).
            Rect bounds = new Rect(new Point(), RenderSize);
            if ((Mouse.LeftButton == MouseButtonState.Pressed) &&
                (IsMouseOver) &&
                (bounds.Contains(Mouse.GetPosition(this))))
            {
                IsPressed = true;
            }
        }

        private void MouseEnterInMenuMode(MenuItemRole role)
        {
            switch (role)
            {
                case MenuItemRole.SubmenuItem:
                case MenuItemRole.TopLevelItem:

                    IsHighlighted = true;
                    break;

                case MenuItemRole.SubmenuHeader:

                    IsHighlighted = true;
                    break;
            }
        }
    }
}
