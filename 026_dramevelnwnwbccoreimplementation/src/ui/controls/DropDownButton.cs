namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// The drop-down button the split button and the window chrome menu button build on: the
    /// <see cref="DropDownActionButton"/> (its other name in this version), with a parameterless
    /// <see cref="CloseDropDown()"/> that subclasses override.
    /// </summary>
    public class DropDownButton : DropDownActionButton
    {
        private bool _focusButtonOnClose = true;

        protected sealed override void CloseDropDown(bool focusButton)
        {
            _focusButtonOnClose = focusButton;
            CloseDropDown();
        }

        protected virtual void CloseDropDown()
        {
            base.CloseDropDown(_focusButtonOnClose);
        }
    }
}
