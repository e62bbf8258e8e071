/*
 * Implements a WPF button that either acts as a click/command source or, when held, opens a
 * drop-down popup, together with the automation peer that exposes it. A left press starts a 500 ms
 * timer. Releasing before the timer fires raises Click and executes Command, while letting it fire
 * sets IsOpen. Keyboard keys click or open in a similar way. After the popup opens, the control
 * captures the mouse over its subtree so a press outside closes it; it also closes when the window
 * deactivates or the control is disabled. Each IsOpen change raises Opened or Closed and notifies
 * the automation peer, which reports expand/collapse state, a read-only value and the drop-down
 * panel's children.
 */
using dramevel.nw.nwbc.core.implementation.ui.windows.CustomChrome;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.trace;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Automation.Peers;
using System.Windows.Automation.Provider;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Threading;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// The template supplies the three named parts, which OnApplyTemplate looks up by name; a
    /// missing or wrongly typed part leaves its field null.
    /// </summary>
    [TemplatePart(Name = PART_DropDownButton, Type = typeof(Button))]
    [TemplatePart(Name = PART_ContentPresenter, Type = typeof(ContentPresenter))]
    [TemplatePart(Name = PART_Popup, Type = typeof(Popup))]
    public class DropDownActionButton : ContentControl, ICommandSource
    {
        private const string PART_DropDownButton = "PART_DropDownButton";
        private const string PART_ContentPresenter = "PART_ContentPresenter";
        private const string PART_Popup = "PART_Popup";

        /// <summary>
        /// The content-presenter part is hit-tested on mouse release to decide whether to close,
        /// and it receives focus when the drop-down is opened by keyboard.
        /// </summary>
        private ContentPresenter _contentPresenter;
        private Popup _popup;
        private ButtonBase _button;
        /// <summary>
        /// The timer runs only from a left press on the closed control until either the release or
        /// its first tick, so its IsEnabled flag also means "press still pending".
        /// </summary>
        private DispatcherTimer _dispatcherTimer;

        static DropDownActionButton()
        {
            // Overrides the default style key so the theme style keyed by this type is applied.
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(DropDownActionButton), new FrameworkPropertyMetadata(typeof(DropDownActionButton)));
        }

        public DropDownActionButton()
        {
            // The outside-captured-element events fire only while this element holds mouse
            // capture, which Popup_Opened takes, so a press elsewhere reaches
            // OnMouseDownOutsideCapturedElement.
            Mouse.AddPreviewMouseUpOutsideCapturedElementHandler(this, OnMouseUpOutsideCapturedElement);
            Mouse.AddPreviewMouseDownOutsideCapturedElementHandler(this, OnMouseDownOutsideCapturedElement);
            Mouse.AddGotMouseCaptureHandler(this, DropDownActionButton_GotMouseCapture);
            Mouse.AddLostMouseCaptureHandler(this, DropDownActionButton_LostMouseCapture);

            // A null source subscribes to Translation's static Refilled2 event through a weak
            // manager, so the event source does not keep this control alive.
            WeakEventManager<Translation, EventArgs>.AddHandler(null, "Refilled2", UpdateToolTip);

            // The 500 ms interval is how long the left button must be held before the drop-down
            // opens instead of a click happening.
            this._dispatcherTimer = new DispatcherTimer(DispatcherPriority.Render);
            this._dispatcherTimer.Interval = TimeSpan.FromMilliseconds(500);
            this._dispatcherTimer.Tick += OpenDropDown;

            // Preview (tunnelling) handlers see the press and release before the inner button part
            // handles the bubbling events, which ButtonBase marks handled.
            this.PreviewMouseLeftButtonDown += DropDownButton_MouseDown;
            this.PreviewMouseLeftButtonUp += DropDownButton_MouseUp;
        }

        private void DropDownActionButton_GotMouseCapture(object sender, MouseEventArgs e)
        {
            Console.WriteLine("GotMouseCapture - MouseCapture: " + e.MouseDevice.Captured);
        }

        private void DropDownActionButton_LostMouseCapture(object sender, MouseEventArgs e)
        {
            Console.WriteLine("LostMouseCapture - MouseCapture: " + e.MouseDevice.Captured);
        }

        /// <summary>
        /// Closes without moving focus back to the button, so focus stays where the user clicked,
        /// and marks the event handled.
        /// </summary>
        private void OnMouseDownOutsideCapturedElement(object sender, MouseButtonEventArgs e)
        {
            Console.WriteLine("OnMouseDownOutsideCapturedElement - MouseCapture: " + e.MouseDevice.Captured);
            CloseDropDown(false);
            e.Handled = true;
        }

        private void OnMouseUpOutsideCapturedElement(object sender, MouseButtonEventArgs e)
        {
            Console.WriteLine("OnMouseUpOutsideCapturedElement - MouseCapture: " + e.MouseDevice.Captured);
        }

        /// <summary>
        /// Supplies the automation Value: the RoutedUICommand's Text when Command is one, otherwise
        /// the button part's content as text, otherwise an empty string; a routed UI command with
        /// Text "Save" yields "Save" whatever the button shows.
        /// </summary>
        internal string GetValue()
        {
            RoutedUICommand cmd = Command as RoutedUICommand;
            if (cmd != null)
            {
                return cmd.Text;
            }
            else
                if (Button.Content != null)
            {
                return Button.Content.ToString();
            }
            return string.Empty;
        }

        /// <summary>
        /// Re-reads the ToolTip and automation Name bindings after translations are refilled; the
        /// 500 ms delayed run lets other Refilled2 handlers update the bound sources first, and
        /// only properties that actually carry a binding are refreshed.
        /// </summary>
        private void UpdateToolTip(object sender, EventArgs args)
        {
            UI.Thread.BeginRun(delegate
            {
                var bindingExpr = BindingOperations.GetBindingExpression(this, ToolTipProperty);
                if (bindingExpr != null)
                {
                    bindingExpr.UpdateTarget();
                }
                bindingExpr = BindingOperations.GetBindingExpression(this, System.Windows.Automation.AutomationProperties.NameProperty);
                if (bindingExpr != null)
                {
                    bindingExpr.UpdateTarget();
                }
            }, 500, "Delay update of tooltips allowing other handlers to complete first");
        }

        /// <summary>
        /// The button part from the template, used by GetValue for the fallback text and by
        /// CloseDropDown to return focus.
        /// </summary>
        internal ButtonBase Button
        {
            get
            {
                return _button;
            }
            set
            {
                _button = value;
            }
        }

        /// <summary>
        /// Timer tick after a 500 ms hold. Stopping the timer first sets IsEnabled to false, which
        /// tells DropDownButton_MouseUp that the coming release belongs to an open drop-down and
        /// not to a click. Clearing isOpenByKeyBoard makes Popup_Opened use StaysOpen false and
        /// skip moving focus into the content.
        /// </summary>
        private void OpenDropDown(object sender, EventArgs e)
        {
            Console.WriteLine("*** OpenDropDown ***");
            _dispatcherTimer.Stop();
            IsOpen = true;
            isOpenByKeyBoard = false;
            RaiseRoutedEvent(OpenedEvent);
        }

        /// <summary>
        /// Only a press on a closed control starts the hold timer, and it takes focus so later key
        /// presses reach OnKeyDown. While the drop-down is open, the press is left to the capture
        /// handlers.
        /// </summary>
        private void DropDownButton_MouseDown(object sender, MouseButtonEventArgs e)
        {
            Console.WriteLine("*** DropDownButton_MouseDown *** MouseCapture: " + e.MouseDevice.Captured);
            if (!IsOpen)
            {
                Focus();
                this._dispatcherTimer.Start();
            }
        }

        /// <summary>
        /// A release before the tick (timer running, closed) stops the timer and clicks. A release
        /// while open with no hold pending closes only if it lands on the content presenter, by
        /// native hit test or because the original source lies inside it. Any other release does
        /// nothing. For example, hold 600 ms, drag onto an item and release: the timer has stopped,
        /// IsOpen is true and the source is inside the presenter, so CloseDropDown(true) runs.
        /// </summary>
        private void DropDownButton_MouseUp(object sender, MouseButtonEventArgs e)
        {
            Console.WriteLine("*** DropDownButton_MouseUp *** MouseCapture: " + e.MouseDevice.Captured);
            if (_dispatcherTimer.IsEnabled && !IsOpen)
            {
                this._dispatcherTimer.Stop();
                OnClick();
            }
            else
            {
                try
                {
                    if (IsOpen && !_dispatcherTimer.IsEnabled)
                    {
                        if (_popup != null)
                        {
                            var orgSource = e.OriginalSource as DependencyObject;
                            if (UiUtil.CheckIfMouseInsideNative(_contentPresenter))
                            {
                                CloseDropDown(true);
                            }
                            else if (_contentPresenter.IsAncestorOf(orgSource))
                            {
                                CloseDropDown(true);
                            }
                        }
                    }
                }
                catch (Exception exc)
                {
                    // Exceptions from the hit tests are logged and swallowed, so a mouse release
                    // never throws out of this handler.
                    Log.LogException(exc, "Failed in DropDownButton_MouseUp");
                }
            }
        }

        #region DropDownContent

        /// <summary>
        /// Content shown in the drop-down; the automation peer lists its children as the selection
        /// when it is a Panel.
        /// </summary>
        public static readonly DependencyProperty DropDownContentProperty = DependencyProperty.Register("DropDownContent", typeof(object), typeof(DropDownActionButton), new UIPropertyMetadata(null, OnDropDownContentChanged));

        public object DropDownContent
        {
            get { return GetValue(DropDownContentProperty); }
            set { SetValue(DropDownContentProperty, value); }
        }

        private static void OnDropDownContentChanged(DependencyObject o, DependencyPropertyChangedEventArgs e)
        {
            DropDownActionButton c = o as DropDownActionButton;
            if (c != null)
            {
                c.OnDropDownContentChanged(e.OldValue, e.NewValue);
            }
        }

        /// <summary>
        /// Hook for derived classes; the base class takes no action when the content changes.
        /// </summary>
        protected virtual void OnDropDownContentChanged(object oldValue, object newValue)
        {
        }

        #endregion

        #region IsOpen

        /// <summary>
        /// The single open state. Mouse, keyboard and automation Expand/Collapse all set it, and
        /// its change callback raises Opened or Closed and the automation expand/collapse event.
        /// </summary>
        public bool IsOpen
        {
            get { return (bool)GetValue(IsOpenProperty); }
            set { SetValue(IsOpenProperty, value); }
        }

        public static readonly DependencyProperty IsOpenProperty = DependencyProperty.Register("IsOpen", typeof(bool), typeof(DropDownActionButton), new UIPropertyMetadata(false, OnIsOpenChanged));

        static void OnIsOpenChanged(DependencyObject o, DependencyPropertyChangedEventArgs e)
        {
            DropDownActionButton c = o as DropDownActionButton;
            if (c != null)
            {
                c.OnIsOpenChanged((bool)e.OldValue, (bool)e.NewValue);
            }
        }

        protected virtual void OnIsOpenChanged(bool oldValue, bool newValue)
        {
            if (newValue)
            {
                RaiseRoutedEvent(OpenedEvent);
            }
            else
            {
                RaiseRoutedEvent(ClosedEvent);
            }
            // FromElement returns only a peer that has already been created, so the automation
            // event is raised only once a client has requested the peer.
            DropDownActionButtonAutomationPeer peer = UIElementAutomationPeer.FromElement(this) as DropDownActionButtonAutomationPeer;
            if (peer != null)
            {
                peer.RaiseExpandCollapseAutomationEvent(oldValue, newValue);
            }
        }

        #endregion

        #region Events

        /// <summary>
        /// On re-templating, Opened is detached from the previous popup before the new part is
        /// fetched, so an old popup cannot still call Popup_Opened and the handler is never
        /// attached twice.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            this.Button = this.GetTemplateChild(PART_DropDownButton) as Button;
            _contentPresenter = this.GetTemplateChild(PART_ContentPresenter) as ContentPresenter;
            if (_popup != null)
            {
                _popup.Opened -= new EventHandler(Popup_Opened);
            }
            _popup = this.GetTemplateChild(PART_Popup) as Popup;
            if (_popup != null)
            {
                _popup.Opened += new EventHandler(Popup_Opened);
            }
        }

        public event RoutedEventHandler Click
        {
            add { AddHandler(ClickEvent, value); }
            remove { RemoveHandler(ClickEvent, value); }
        }

        public event RoutedEventHandler Opened
        {
            add { AddHandler(OpenedEvent, value); }
            remove { RemoveHandler(OpenedEvent, value); }
        }
        public event RoutedEventHandler Closed
        {
            add { AddHandler(ClosedEvent, value); }
            remove { RemoveHandler(ClosedEvent, value); }
        }

        /// <summary>
        /// All three events bubble, so ancestors can handle them without referencing this control.
        /// </summary>
        public static readonly RoutedEvent ClickEvent = EventManager.RegisterRoutedEvent("Click", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DropDownActionButton));
        public static readonly RoutedEvent OpenedEvent = EventManager.RegisterRoutedEvent("Opened", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DropDownActionButton));
        public static readonly RoutedEvent ClosedEvent = EventManager.RegisterRoutedEvent("Closed", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DropDownActionButton));

        #endregion

        #region EventHandlers

        /// <summary>
        /// True from a keyboard open until the next close or mouse open; Popup_Opened uses it to
        /// choose StaysOpen, the Return-to-close handler and the initial focus.
        /// </summary>
        protected bool isOpenByKeyBoard;
        /// <summary>
        /// On a closed control, Space or Return clicks rather than opens, and other keys open it
        /// only when KeyboardUtilities reports they change popup state. While open, Escape, Space
        /// or Return close it and refocus the button. Keys in no branch stay unhandled and keep
        /// routing.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.Key == Key.Space || e.Key == Key.Return)
            {
                if (!IsOpen)
                {
                    OnClick();
                    return;
                }
            }

            if (!IsOpen)
            {
                if (KeyboardUtilities.IsKeyModifyingPopupState(e))
                {
                    isOpenByKeyBoard = true;
                    IsOpen = true;
                    e.Handled = true;
                    RaiseRoutedEvent(OpenedEvent);
                }
            }
            else if (IsOpen)
            {
                if (e.Key == Key.Escape || e.Key == Key.Space || e.Key == Key.Return)
                {
                    CloseDropDown(true);
                    e.Handled = true;
                }
            }
        }

        private void DropDownButton_Click(object sender, RoutedEventArgs e)
        {
            OnClick();
        }

        private void CanExecuteChanged(object sender, EventArgs e)
        {
            CanExecuteChanged();
        }

        /// <summary>
        /// Runs on every popup open. A keyboard open keeps the popup open on outside clicks and
        /// closes it 100 ms after Return inside it, while a mouse open lets the popup close itself.
        /// The window's Deactivated handler is removed again when the popup closes; the removal
        /// works because delegates for the same instance method compare equal.
        /// </summary>
        private void Popup_Opened(object sender, EventArgs e)
        {
            if (sender is Popup)
            {
                Popup p = sender as Popup;
                if (this.isOpenByKeyBoard)
                {
                    p.StaysOpen = true;
                    p.PreviewKeyDown += delegate (object snd, KeyEventArgs args)
                    {
                        if (args.Key == Key.Return)
                        {
                            UI.Thread.BeginRun(delegate
                            {
                                CloseDropDown(false);
                            }, 100, "Delay Close Dropdown");
                        }
                    };
                }
                else
                {
                    p.StaysOpen = false;
                }
                CustomChromeWindow window = UiUtil.Ancestor<CustomChromeWindow>(this);
                if (window != null)
                {
                    window.Deactivated += new EventHandler(Window_Deactivated);
                }
                p.Closed += delegate (object a, EventArgs b)
                {
                    if (window != null)
                    {
                        window.Deactivated -= new EventHandler(Window_Deactivated);
                    }
                };
                // One-shot subscription: the handler removes itself on its first call and closes
                // an open drop-down if that change disabled the control.
                IsEnabledChanged += DropDownActionButton_IsEnabledChanged;
                // SubTree capture lets elements inside this control keep receiving mouse input,
                // while presses elsewhere raise the outside-captured-element events. For a
                // keyboard open, focus is put on the presenter and then moved to its next focus
                // stop.
                UI.Thread.BeginRun(delegate
                {
                    Console.WriteLine("Popup_Opened - MouseCapture: " + Mouse.Captured);
                    Mouse.Capture(this, CaptureMode.SubTree);
                    if (_contentPresenter != null && this.isOpenByKeyBoard)
                    {
                        _contentPresenter.Focus();
                        Keyboard.Focus(_contentPresenter);
                        _contentPresenter.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
                    }
                }, 100, "Delay Log Capture");
            }
        }

        private void DropDownActionButton_IsEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            IsEnabledChanged -= DropDownActionButton_IsEnabledChanged;
            if (IsOpen && !IsEnabled)
            {
                CloseDropDown(false);
            }
        }

        /// <summary>
        /// Deactivating the ancestor window closes the drop-down and returns focus to the button.
        /// </summary>
        private void Window_Deactivated(object sender, EventArgs e)
        {
            CloseDropDown(true);
        }

        #endregion

        #region ICommandSource Members

        /// <summary>
        /// Returns false when there is no command. Routed commands are queried against
        /// CommandTarget, or against the source itself when none is set, so command bindings along
        /// that element's route decide; plain commands ignore the target.
        /// </summary>
        internal static bool CanExecuteCommandSource(ICommandSource commandSource)
        {
            ICommand command = commandSource.Command;
            if (command != null)
            {
                object parameter = commandSource.CommandParameter;
                IInputElement target = commandSource.CommandTarget;
                RoutedCommand routed = command as RoutedCommand;
                if (routed != null)
                {
                    if (target == null)
                    {
                        target = commandSource as IInputElement;
                    }
                    return routed.CanExecute(parameter, target);
                }
                else
                {
                    return command.CanExecute(parameter);
                }
            }

            return false;
        }

        /// <summary>
        /// IsEnabled follows the command only while one is set, so clearing Command leaves
        /// IsEnabled at its last value.
        /// </summary>
        private void CanExecuteChanged()
        {
            if (this.Command != null)
            {
                IsEnabled = CanExecuteCommandSource(this);
            }
        }

        /// <summary>
        /// Releases this element's capture and any capture the presenter holds, sets IsOpen false
        /// only if it is open, always raises Closed, and optionally returns focus to the button
        /// part. Callers pass false when focus should stay where the user moved it, such as after a
        /// press outside.
        /// </summary>
        protected virtual void CloseDropDown(bool focusButton)
        {
            isOpenByKeyBoard = false;
            Console.WriteLine("*** CloseDropDown *** ");
            ReleaseMouseCapture();
            if (Mouse.Captured == _contentPresenter)
            {
                Mouse.Capture(null);
            }
            if (IsOpen)
            {
                IsOpen = false;
            }
            RaiseRoutedEvent(ClosedEvent);
            if (focusButton)
            {
                Button.Focus();
            }
        }

        /// <summary>
        /// Click is raised before the command executes, so its handlers run first.
        /// </summary>
        protected internal virtual void OnClick()
        {
            RaiseRoutedEvent(ClickEvent);
            RaiseCommand();
        }

        protected void RaiseRoutedEvent(RoutedEvent routedEvent)
        {
            RoutedEventArgs args = new RoutedEventArgs(routedEvent, this);
            RaiseEvent(args);
        }

        /// <summary>
        /// Routed commands execute against CommandTarget, or against this control when none is set,
        /// which matches the target CanExecuteCommandSource checks.
        /// </summary>
        private void RaiseCommand()
        {
            if (Command != null)
            {
                RoutedCommand routed = Command as RoutedCommand;
                if (routed == null)
                {
                    Command.Execute(CommandParameter);
                }
                else
                {
                    routed.Execute(CommandParameter, CommandTarget ?? this);
                }
            }
        }

        #region Command

        [TypeConverter(typeof(CommandConverter))]
        public ICommand Command
        {
            get { return (ICommand)GetValue(CommandProperty); }
            set { SetValue(CommandProperty, value); }
        }

        public static readonly DependencyProperty CommandProperty = DependencyProperty.Register("Command", typeof(ICommand), typeof(DropDownActionButton), new PropertyMetadata(null, OnCommandChanged));
        /// <summary>
        /// Keeps the handler strongly referenced: routed commands forward CanExecuteChanged to
        /// CommandManager.RequerySuggested, which holds handlers only weakly, so a delegate held
        /// nowhere else could be collected.
        /// </summary>
        private EventHandler canExecuteChangedHandler;
      
        private static void OnCommandChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            DropDownActionButton c = d as DropDownActionButton;
            if (c != null)
            {
                c.OnCommandChanged((ICommand)e.OldValue, (ICommand)e.NewValue);
            }
        }

        /// <summary>
        /// Detaches from the old command, attaches to the new one, then re-evaluates IsEnabled
        /// against the new command at once.
        /// </summary>
        protected virtual void OnCommandChanged(ICommand oldValue, ICommand newValue)
        {
            if (oldValue != null)
            {
                UnhookCommand(oldValue, newValue);
            }
            HookUpCommand(oldValue, newValue);
            CanExecuteChanged();
        }

        /// <summary>
        /// A fresh delegate removes the earlier subscription because delegates with the same target
        /// and method are equal.
        /// </summary>
        private void UnhookCommand(ICommand oldCommand, ICommand newCommand)
        {
            EventHandler handler = new EventHandler(this.CanExecuteChanged);
            oldCommand.CanExecuteChanged -= handler;
        }

        private void HookUpCommand(ICommand oldCommand, ICommand newCommand)
        {
            EventHandler handler = new EventHandler(this.CanExecuteChanged);
            this.canExecuteChangedHandler = handler;
            if (newCommand != null)
            {
                newCommand.CanExecuteChanged += this.canExecuteChangedHandler;
            }
        }

        #endregion

        public static readonly DependencyProperty CommandParameterProperty = DependencyProperty.Register("CommandParameter", typeof(object), typeof(DropDownActionButton), new PropertyMetadata(null));

        public object CommandParameter
        {
            get { return GetValue(CommandParameterProperty); }
            set { SetValue(CommandParameterProperty, value); }
        }

        public IInputElement CommandTarget
        {
            get { return (IInputElement)GetValue(CommandTargetProperty); }
            set { SetValue(CommandTargetProperty, value); }
        }

        public static readonly DependencyProperty CommandTargetProperty = DependencyProperty.Register("CommandTarget", typeof(IInputElement), typeof(DropDownActionButton), new PropertyMetadata(null));

        #endregion

        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new DropDownActionButtonAutomationPeer(this);
        }
    }

    /// <summary>
    /// Reports the control to UI Automation as a split button with class name MenuButton. It
    /// answers the ExpandCollapse, Value and Selection patterns itself and leaves other patterns to
    /// the base peer.
    /// </summary>
    public class DropDownActionButtonAutomationPeer : FrameworkElementAutomationPeer, IValueProvider, IExpandCollapseProvider, ISelectionProvider
    {
        public DropDownActionButtonAutomationPeer(DropDownActionButton dropdownButton) : base(dropdownButton) { }

        protected override AutomationControlType GetAutomationControlTypeCore()
        {
            CustomChromeWindow win = UiUtil.Ancestor<CustomChromeWindow>(this.Owner);

            return AutomationControlType.SplitButton;
        }
        protected override string GetClassNameCore() { return "MenuButton"; }

        /// <summary>
        /// Called from OnIsOpenChanged; true maps to Expanded and false to Collapsed for both the
        /// old and new values.
        /// </summary>
        internal void RaiseExpandCollapseAutomationEvent(bool oldValue, bool newValue)
        {
            RaisePropertyChangedEvent(ExpandCollapsePatternIdentifiers.ExpandCollapseStateProperty, oldValue ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed, newValue ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed);
        }

        public override object GetPattern(PatternInterface patternInterface)
        {
            if (patternInterface == PatternInterface.ExpandCollapse)
            {
                return this;
            }
            else if (patternInterface == PatternInterface.Value)
            {
                return this;
            }
            else if (patternInterface == PatternInterface.Selection)
                return this;
            return base.GetPattern(patternInterface);
        }

        #region IValueProvider Members
        void IValueProvider.SetValue(string value)
        {
            throw new System.NotSupportedException();
        }

        bool IValueProvider.IsReadOnly
        {
            get { return true; }
        }

        /// <summary>
        /// Read-only text taken from DropDownActionButton.GetValue; SetValue always throws
        /// NotSupportedException.
        /// </summary>
        string IValueProvider.Value
        {
            get
            {
                DropDownActionButton dropdownButton = (DropDownActionButton)this.Owner;
                return dropdownButton.GetValue();
            }
        }

        #endregion

        #region IExpandCollapseProvider Members

        /// <summary>
        /// Expand and Collapse only set IsOpen; the Opened and Closed events and the automation
        /// notification then come from the IsOpen change callback.
        /// </summary>
        public void Collapse()
        {
            DropDownActionButton dropdownButton = (DropDownActionButton)this.Owner;
            dropdownButton.IsOpen = false;
        }

        public void Expand()
        {
            DropDownActionButton dropdownButton = (DropDownActionButton)this.Owner;
            dropdownButton.IsOpen = true;
        }

        public ExpandCollapseState ExpandCollapseState
        {
            get
            {
                DropDownActionButton dropdownButton = (DropDownActionButton)this.Owner;
                return (dropdownButton.IsOpen ? ExpandCollapseState.Expanded : ExpandCollapseState.Collapsed);
            }
        }

        #endregion

        #region ISelectionProvider Members

        bool ISelectionProvider.CanSelectMultiple
        {
            get { return false; }
        }

        /// <summary>
        /// Returns an empty array when the control is disabled or closed, or when DropDownContent
        /// is not a Panel. Otherwise it returns one provider per panel child in Children order, so
        /// an open StackPanel of three buttons yields three providers.
        /// </summary>
        IRawElementProviderSimple[] ISelectionProvider.GetSelection()
        {
            DropDownActionButton owner = this.Owner as DropDownActionButton;
            if (!owner.IsEnabled)
            {
                return new IRawElementProviderSimple[] { };
            }

            if (!owner.IsOpen)
            {
                return new IRawElementProviderSimple[] { };
            }

            Panel panel = owner.DropDownContent as Panel;
            System.Collections.Generic.List<IRawElementProviderSimple> ie = new System.Collections.Generic.List<IRawElementProviderSimple>();
            if (panel != null)
            {
                foreach (UIElement child in panel.Children)
                { 
                    AutomationPeer childPeer = UIElementAutomationPeer.CreatePeerForElement(child);
                    ie.Add(this.ProviderFromPeer(childPeer));
                }
            }

            return ie.ToArray();
        }

        bool ISelectionProvider.IsSelectionRequired
        {
            get { return false; }
        }

        #endregion
    }
}
