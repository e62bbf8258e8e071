/*
 * Replaces the plain show and hide of an expander's content with height animations on the
 * template's content presenter. Expanding stops any collapse storyboard and collapsing stops any
 * expand storyboard, so only one of them drives Height at a time. When the application disallows
 * animation, the content's visibility switches at once instead. The template parts are looked up
 * in OnApplyTemplate, so nothing is animated until a template that has them is applied. The
 * automation peer reports set size and position from the navigation tree model in the DataContext,
 * or from the enclosing ListBox for top-level items.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.Windows.Controls.Primitives;
using System.Windows.Automation.Peers;
using System.Windows.Input;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
	/// <summary>
	///   Animated expander
	/// </summary>

	internal class AnimatedExpander : Expander
    {
        /// <summary>
        /// Either template part is null when the template lacks it or it has another type, so the
        /// animation methods check _contentPresenter before using it.
        /// </summary>
        ContentPresenter _contentPresenter;
        ToggleButton _toggler;
        DoubleAnimation _expandAnimation;
        DoubleAnimation _collapseAnimation;
        Storyboard _expandStoryBoard;
        Storyboard _collapseStoryBoard;
        /// <summary>
        /// Natural content height measured by the last expand that did not cut a collapse short; it
        /// is reused as the target when a collapse is interrupted.
        /// </summary>
        double _lastTargetHeight = 0;
        /// <summary>
        /// Set when a storyboard begins and cleared in its Completed handler; _collapseRunning lets
        /// ExpandAnimation tell whether it interrupted a running collapse.
        /// </summary>
        bool _collapseRunning = false;
        bool _expandRunning = false;

        public override void OnApplyTemplate()
        {
           base.OnApplyTemplate();
           _contentPresenter = this.Template.FindName("ExpandSite", this) as ContentPresenter;
           _toggler = this.Template.FindName("HeaderSite", this) as ToggleButton;

           /* workaround acc: set focus explictly to toggler if expander has got focus */
           this.GotKeyboardFocus += AnimatedExpander_GotKeyboardFocus;
       }

        /// <summary>
        /// Passes focus to the header toggle button only when the expander itself receives focus,
        /// not one of its children.
        /// </summary>
        private void AnimatedExpander_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
           if (e.OriginalSource == this)
           {
              Keyboard.Focus(_toggler);
           }
        }

        /// <summary>
        /// Animates the presenter's Height from its current on-screen height to its natural height
        /// over 500 ms with a quartic ease-out.
        /// </summary>
        void ExpandAnimation()
        {

           if (_contentPresenter != null && App.Current.IsAnimationAllowed)
           {
              bool interrupeted = false;
              // A collapse that is still running when the user expands again counts as
              // interrupted; its storyboard is stopped and dropped so it cannot keep driving
              // Height.
              if (_collapseStoryBoard != null)
              {
                 _collapseStoryBoard.Stop();
                 _collapseStoryBoard = null;
                 if (_collapseRunning)
                 {
                    interrupeted = true;
                 }
              }
              // The presenter must be visible before Measure, because a collapsed element reports
              // a desired size of zero.
              _contentPresenter.Visibility = Visibility.Visible;
              _contentPresenter.Measure(new Size(ActualWidth, Double.PositiveInfinity));
              _contentPresenter.InvalidateMeasure();
              double targetheight = _contentPresenter.DesiredSize.Height;
              // Example: an expand measures 200 and stores it; a collapse has reached 120 when the
              // user expands again, so this animation runs from 120 back to the stored 200.
              if (interrupeted)
              {
                 targetheight = _lastTargetHeight;
              }
              else
              {
                 _lastTargetHeight = targetheight;
              }
              _expandStoryBoard = new Storyboard();
              // Starting from ActualHeight keeps the motion continuous: it is 0 from the fully
              // collapsed state, or the height reached by an interrupted collapse.
              _expandAnimation = new DoubleAnimation(_contentPresenter.ActualHeight, targetheight,
                 new Duration(new TimeSpan(0, 0, 0, 0, 500)));
              _expandAnimation.EasingFunction = new QuarticEase { EasingMode = EasingMode.EaseOut };
              _expandStoryBoard.Children.Add(_expandAnimation);
              // With FillBehavior.Stop the animated value is dropped at the end, so Height returns
              // to its non-animated value and the content can resize freely once expanded.
              _expandStoryBoard.FillBehavior = System.Windows.Media.Animation.FillBehavior.Stop;
              Storyboard.SetTargetProperty(_expandAnimation, new PropertyPath(FrameworkElement.HeightProperty));
              _expandStoryBoard.Completed += delegate(object a, EventArgs b)
              {
                 _expandRunning = false;
              };
              _expandStoryBoard.Begin(_contentPresenter);
              _expandRunning = true;
           }
           else if (_contentPresenter != null)
           {
              _contentPresenter.Visibility = Visibility.Visible;
           }
        }

        protected override void OnExpanded()
        {
           base.OnExpanded();

           /* perform expand animation */
           ExpandAnimation();
        }

        protected override void OnCollapsed()
        {
           base.OnCollapsed();

           /* perform collapse animation */
           CollapseAnimation();
        }

        /// <summary>
        /// Animates Height down to 0 over 400 ms; unlike expanding, this also requires tab
        /// animation to be allowed, otherwise the content is hidden at once.
        /// </summary>
        void CollapseAnimation()
        {
           if (_contentPresenter != null && App.Current.IsAnimationAllowed && App.Current.IsTabAnimationAllowed)
            {
                double targetheight = 0;
                if (_expandStoryBoard != null)
                {
                    _expandStoryBoard.Stop();
                    _expandStoryBoard = null;
                }
                _collapseStoryBoard = new Storyboard();
                _collapseAnimation = new DoubleAnimation(_contentPresenter.ActualHeight, targetheight, 
                    new Duration(new TimeSpan(0, 0, 0, 0, 400)));
                _collapseAnimation.EasingFunction = new QuarticEase { EasingMode = EasingMode.EaseOut };
                _collapseStoryBoard.Children.Add(_collapseAnimation);
                _collapseStoryBoard.FillBehavior = System.Windows.Media.Animation.FillBehavior.Stop;
                Storyboard.SetTargetProperty(_collapseAnimation, new PropertyPath(FrameworkElement.HeightProperty));
                // FillBehavior.Stop restores the full height at the end, so the content is hidden
                // here; the IsExpanded check keeps it visible if the user expanded again before
                // the collapse finished.
                _collapseStoryBoard.Completed += delegate(object a, EventArgs b)
                {
                    if (IsExpanded == false)
                    {
                       _contentPresenter.Visibility = Visibility.Collapsed;
                    }
                    _collapseRunning = false;
                };
                _collapseStoryBoard.Begin(_contentPresenter);
                _collapseRunning = true;
            }
            else if (_contentPresenter != null)
            {
                _contentPresenter.Visibility = Visibility.Collapsed;
            }
        }

        protected override AutomationPeer OnCreateAutomationPeer()
        {
           return new AnimatedExpanderAutomationPeer(this);
        }
    }

    public class AnimatedExpanderAutomationPeer : ExpanderAutomationPeer
    {
       public AnimatedExpanderAutomationPeer(Expander owner)
            : base(owner)
        {
        }

       /// <summary>
       /// Gets the children of this element.
       /// </summary>
       protected override System.Collections.Generic.List<System.Windows.Automation.Peers.AutomationPeer> GetChildrenCore()
       {
          return base.GetChildrenCore();
       }

       protected override System.Collections.Generic.List<System.Windows.Automation.Peers.AutomationPeer> GetControlledPeersCore()
       {
          return base.GetControlledPeersCore();
       }

       /// <summary>
       /// Counts the set the element belongs to: the children of its parent tree node, or for a
       /// top-level node the items of the enclosing ListBox; in all other cases the base value.
       /// </summary>
       protected override int GetSizeOfSetCore()
       {
          int size = base.GetSizeOfSetCore();
          var treeViewModel = Owner is FrameworkElement ? (Owner as FrameworkElement).DataContext as TabbedBrowsing.NaviTreeViewModel : null;
          if (treeViewModel != null && treeViewModel.Parent != null && treeViewModel.Parent.HasChildren)
          {
             return treeViewModel.Parent.Children.Count;
          }
          else if (treeViewModel != null && treeViewModel.Parent == null)
          {
             System.Windows.Controls.ListBox listbox =
                dramevel.nw.nwbc.uiutil.implementation.UiUtil.Ancestor<System.Windows.Controls.ListBox>(Owner);
             if (listbox != null)
             {
                return listbox.Items.Count;
             }
          }
          return size;
       }

       /// <summary>
       /// Returns a 1-based position within the same set; for example, the third child has IndexOf
       /// 2 and is reported as 3, while an item missing from the list gives -1 and so 0.
       /// </summary>
       protected override int GetPositionInSetCore()
       {
          int position = base.GetPositionInSetCore();
          var treeViewModel = Owner is FrameworkElement ? (Owner as FrameworkElement).DataContext as TabbedBrowsing.NaviTreeViewModel : null;
          if (treeViewModel != null && treeViewModel.Parent != null && treeViewModel.Parent.HasChildren)
          {
             var index = treeViewModel.Parent.Children.IndexOf(treeViewModel);
             index++;
             return index;
          }
          else if (treeViewModel != null && treeViewModel.Parent == null)
          {
             System.Windows.Controls.ListBox listbox =
                dramevel.nw.nwbc.uiutil.implementation.UiUtil.Ancestor<System.Windows.Controls.ListBox>(Owner);
             if (listbox != null)
             {
                var index = listbox.Items.IndexOf(treeViewModel);
                index++;
                return index;
             }
          }
          return position;
       }

    }
}
