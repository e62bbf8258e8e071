/*
 * Moves keyboard focus between registered navigation groups, ordered ascending by priority, for
 * next, previous or by-number requests. AddNavigationGroup and RemoveNavigationGroup keep
 * _keyboardNavigationGroups sorted with GroupComparer over _groupPriority. FocusNextGroup and
 * FocusPreviousGroup locate the current group through FindFocusedGroup, step to the neighbour with
 * wrap-around, skip unusable groups via TryNextOne or TryPreviousOne, and then hand off to the
 * private FocusGroup(TraversalRequest), which chooses a concrete element by group type. That
 * method can call the stepping methods again with the current group as start. For that reason
 * __currentFocusedGroup and loopIndex are shared across the recursion, and loopIndex caps the hops
 * at the group count plus one.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.browser.external;
using dramevel.nw.nwbc.core.implementation.FocusHandling;
namespace dramevel.nw.nwbc.core.implementation.FocusHandling
{
  internal class GroupNavigationManager : IDisposable
  {
    /// <summary>
    /// The group chosen as the navigation target. It is set by FindFocusedGroup, the stepping
    /// helpers and FocusGroup(int), and read by FocusGroup(TraversalRequest).
    /// </summary>
    private FrameworkElement __currentFocusedGroup;
    /// <summary>
    /// Hop counter for one navigation request. It is reset to 0 when a request starts fresh and
    /// bumped on each skip or retry. Every path gives up once it exceeds the group count plus one,
    /// so a ring of unusable groups cannot recurse without end.
    /// </summary>
    private int loopIndex;
    private readonly FrameworkElement _parentScope;

    /// <summary>
    /// Groups in navigation order, re-sorted after each add or remove.
    /// </summary>
    List<FrameworkElement> _keyboardNavigationGroups = new List<FrameworkElement>();
    /// <summary>
    /// Priority per group, as given on its first registration. Groups missing here sort as 0.
    /// </summary>
    Dictionary<FrameworkElement, int> _groupPriority = new Dictionary<FrameworkElement, int>();

    /// <summary>
    /// Returns the same list instance the manager sorts and walks, so changes made through it alter
    /// navigation order directly.
    /// </summary>
    public List<FrameworkElement> KeyboardNavigationGroups
    {
        get { return _keyboardNavigationGroups; }
    }
        
    #region GroupNavigation

    #region Helper

    /// <summary>
    /// Resolves the group holding focus. It first tries hosted content matching the current focus
    /// handling mode, then the nearest grouped ancestor of the WPF keyboard focus, then the first
    /// group. At least one group is required; both stepping methods check the count before calling.
    /// </summary>
    internal FrameworkElement FindFocusedGroup()
    {
        __currentFocusedGroup = null;
        foreach (FrameworkElement group in _keyboardNavigationGroups)
        {
            // A forms host counts as focused when its hash code equals the static value
            // WindowsFormsHostExtended.__hashCodeOfLastFocused.
            if (group is StackedCanvasContainer && NWBCFocusManager.CurrentFocusHandlingMode == FocusHandlingMode.MainCanvas)
            {
                WindowsFormsHostExtended formsHost = ((StackedCanvasContainer)group).VisibleCanvasContainer.WinHost as WindowsFormsHostExtended;
                if (formsHost != null && formsHost.GetHashCode() == WindowsFormsHostExtended.__hashCodeOfLastFocused)
                {
                    __currentFocusedGroup = group;
                    break;
                }
            }
            else if (group is Sidepanel.StackedSidepanelItemsControl && NWBCFocusManager.CurrentFocusHandlingMode == FocusHandlingMode.MainCanvas)
            {

                Sidepanel.PanelCanvasContainer panel = ((Sidepanel.StackedSidepanelItemsControl)group).VisibleCanvasContainer;
                // A side panel may have no visible container, and such a group is passed over.
                if (panel == null)
                    continue;

                WindowsFormsHostExtended formsHost = panel.WinHost as WindowsFormsHostExtended;
                
                if (formsHost != null && formsHost.GetHashCode() == WindowsFormsHostExtended.__hashCodeOfLastFocused)
                {
                    __currentFocusedGroup = group;
                    break;
                }
            }
            else if (group is StackedCanvasContainer && FocusHandling.NWBCFocusManager.CurrentFocusHandlingMode == FocusHandlingMode.RemoteBrowserHost)
            {
                // In remote browser mode the host's own FocusWithinHost flag decides.
                RemoteBrowserHost remoteBrowserHost = ((StackedCanvasContainer)group).VisibleCanvasContainer.RemoteBrowserHost;
                if (remoteBrowserHost != null && remoteBrowserHost.FocusWithinHost)
                {
                    __currentFocusedGroup = group;
                    break;
                }
            }
            else if (group is Sidepanel.StackedSidepanelItemsControl && FocusHandling.NWBCFocusManager.CurrentFocusHandlingMode == FocusHandlingMode.RemoteBrowserHost)
            {
                RemoteBrowserHost remoteBrowserHost = ((Sidepanel.StackedSidepanelItemsControl)group).VisibleCanvasContainer?.RemoteBrowserHost;
                if (remoteBrowserHost != null && remoteBrowserHost.FocusWithinHost)
                {
                    __currentFocusedGroup = group;
                    break;
                }
            }
        }
        if (__currentFocusedGroup == null)
        {
            DependencyObject focusedElement = Keyboard.FocusedElement as DependencyObject;

            // The element found may carry a group number without being a registered group, in
            // which case callers get -1 from IndexOf.
            if(focusedElement != null) 
            {
                // try to find the closest group related to the keyboard'ish focused element
                __currentFocusedGroup = GetClosestFocusGroup(focusedElement) as FrameworkElement;
            }
        }

        if (__currentFocusedGroup == null) __currentFocusedGroup = _keyboardNavigationGroups[0];

        return __currentFocusedGroup;
    }

    /// <summary>
    /// A null start group marks a fresh request: the focused group is looked up and loopIndex is
    /// reset. A non-null start comes from FocusGroup when its target could not take focus; it
    /// continues from __currentFocusedGroup and keeps the hop count.
    /// </summary>
    internal void FocusPreviousGroup(FrameworkElement currentStartGroup = null)
    {
        if (_keyboardNavigationGroups.Count > 0)
        {
            if (currentStartGroup == null) { FindFocusedGroup(); loopIndex = 0; }

            // IndexOf gives -1 for a group outside the list, and both -1 and 0 wrap to the last
            // group. With three groups, index 0 or -1 moves to 2, and index 2 moves to 1.
            var index = _keyboardNavigationGroups.IndexOf(__currentFocusedGroup);
            if (index <= 0)
                index = _keyboardNavigationGroups.Count - 1;
            else
                index--;

            __currentFocusedGroup = _keyboardNavigationGroups[index];

            // An unusable neighbour starts a backward scan. TryPreviousOne tests only visibility
            // for the groups after this one.
            if (ShouldTryNextOne(__currentFocusedGroup))
            {
                if (currentStartGroup == null) loopIndex = 0;
                TryPreviousOne(index); // get another one
            }
        }
        // Focus is applied with direction Previous, so a target that fails continues backwards.
        FocusGroup(new TraversalRequest(FocusNavigationDirection.Previous));
    }

    /// <summary>
    /// Returns the element itself when its navigation group number is above 0. Otherwise it returns
    /// the nearest visual ancestor with such a number, or null when the walk reaches the root
    /// without a match.
    /// </summary>
    private DependencyObject GetClosestFocusGroup(DependencyObject focusedElement)
    {
        // try to find the closest group related to the keyboard'ish focused element
        int groupNumber = NWBCFocusManager.GetNavigationGroup(focusedElement);
        if (groupNumber > 0)
        {
            // we found a group number, let's take it
            return focusedElement;
        }
        else
        {
            DependencyObject parent = focusedElement;
            while (parent != null) 
            { 
                parent = VisualTreeHelper.GetParent(parent);
                if (parent == null)
                {
                    return null;
                }
                int parentGroupNumber = NWBCFocusManager.GetNavigationGroup(parent);
                if (parentGroupNumber > 0)
                {
                    //found a grouped parent
                    return parent;
                }
            }
        }
        return null;
    }
            
    /// <summary>
    /// Steps one group back, wrapping from index 0 to the last, and repeats while the group is
    /// hidden. With three groups the walk stops once loopIndex passes 4, leaving
    /// __currentFocusedGroup at the last group examined.
    /// </summary>
    private void TryPreviousOne(int i)
    {
        i--;
        loopIndex++;

        if (loopIndex > _keyboardNavigationGroups.Count + 1) return;

        if (i == -1)
            i = _keyboardNavigationGroups.Count - 1;

        __currentFocusedGroup = _keyboardNavigationGroups[i];

        if (!__currentFocusedGroup.IsVisible)
            TryPreviousOne(i);
    }

    #endregion

    /// <summary>
    /// Targets the first group whose navigation group number equals groupNumber and focuses it with
    /// a forward request. loopIndex is reset because this starts a new request. An unknown number
    /// changes nothing.
    /// </summary>
    internal void FocusGroup(Int32 groupNumber)
    {
        foreach (FrameworkElement group in KeyboardNavigationGroups)
        {
            int i = NWBCFocusManager.GetNavigationGroup(group);
            if (i == groupNumber)
            {
                __currentFocusedGroup = group;
                loopIndex = 0;
                FocusGroup(new TraversalRequest(FocusNavigationDirection.Next));
                return;
            }
        }
    }

    /// <summary>
    /// Forward counterpart of FocusPreviousGroup, with the same start-group rule. Unlike it, a
    /// focused group outside the list is not stepped from; that group itself is passed to
    /// FocusGroup.
    /// </summary>
    internal void FocusNextGroup(FrameworkElement currentStartGroup = null)
    {
        if (_keyboardNavigationGroups.Count > 0)
        {
            if (currentStartGroup == null) { FindFocusedGroup(); loopIndex = 0; }

            if (_keyboardNavigationGroups.Contains(__currentFocusedGroup))
            {
                int index = _keyboardNavigationGroups.IndexOf(__currentFocusedGroup);
                index++;
                // Wraps from the last index to 0; with three groups, index 2 steps to 0.
                if (index == _keyboardNavigationGroups.Count) index = 0;

                __currentFocusedGroup = _keyboardNavigationGroups[index];

                if (ShouldTryNextOne(__currentFocusedGroup))
                {
                    if (currentStartGroup == null) loopIndex = 0;
                    TryNextOne(index);
                }
            }
        }
        FocusGroup(new TraversalRequest(FocusNavigationDirection.Next));
    }
        
    #endregion

    public GroupNavigationManager(FrameworkElement scope)
    {
        _parentScope = scope;
    }

    #region Helper
       
    /// <summary>
    /// A group is passed over when it is null, hidden, disabled, zero-sized in either dimension, or
    /// an ItemsControl with no items.
    /// </summary>
    private bool ShouldTryNextOne(FrameworkElement group)
    {
        if (group == null) return true;
        if (!group.IsVisible) return true;
        if (group is ItemsControl && (group as ItemsControl).Items.Count == 0) return true;
        if (group.ActualHeight == 0 || group.ActualWidth == 0) return true;
        if (!group.IsEnabled) return true;

        return false;
    }

    /// <summary>
    /// Steps one group forward, wrapping to 0, and repeats while ShouldTryNextOne rejects the
    /// group, until loopIndex exceeds the group count plus one.
    /// </summary>
    private void TryNextOne(int i)
    {
        i++;
        loopIndex++;
        if (loopIndex > _keyboardNavigationGroups.Count + 1) return;

        if (i == _keyboardNavigationGroups.Count) i = 0;

        __currentFocusedGroup = _keyboardNavigationGroups[i];

        if (ShouldTryNextOne(__currentFocusedGroup))
            TryNextOne(i); // get another one
    }
        
    /// <summary>
    /// Focuses an element inside __currentFocusedGroup, chosen by the group's type. Canvas and side
    /// panel groups focus their hosted forms or remote browser content. The speed bar and shell
    /// menu focus a named inner control. Any other group goes through the generic path below. In
    /// the canvas and generic paths, a target that takes no focus passes the request on in its own
    /// direction through FocusNextGroup or FocusPreviousGroup.
    /// </summary>
    private void FocusGroup(TraversalRequest request)
    {
        if (__currentFocusedGroup is StackedCanvasContainer)
        {
            MainCanvasContainer focusGroup = ((StackedCanvasContainer)__currentFocusedGroup).VisibleCanvasContainer;
            WindowsFormsHostExtended host = focusGroup.WinHost as WindowsFormsHostExtended;
            if (host != null)
            {
                host.Focus();
            }
            else if(focusGroup.RemoteBrowserHost != null)
            {
                focusGroup.RemoteBrowserHost?.Focus();
            }
            else if (focusGroup.Canvas is canvas.wpf.WpfCanvas)
            {
                // A WPF canvas has no host to focus here, so the request passes to the
                // neighbouring group while the hop limit allows.
                if (++loopIndex > _keyboardNavigationGroups.Count + 1) return;
                if (request.FocusNavigationDirection == FocusNavigationDirection.Next)
                    FocusNextGroup(__currentFocusedGroup);
                else
                    FocusPreviousGroup(__currentFocusedGroup);
            }
        }
        else if (__currentFocusedGroup is Sidepanel.StackedSidepanelItemsControl)
        {
            var focusGroup = ((Sidepanel.StackedSidepanelItemsControl)__currentFocusedGroup).VisibleCanvasContainer;
            if (focusGroup != null)
            {
                WindowsFormsHostExtended host = focusGroup.WinHost as WindowsFormsHostExtended;
                if (host != null)
                {
                    host.Focus();
                }
                else
                {
                    focusGroup.RemoteBrowserHost?.Focus();
                }
            }
        }
        else if (__currentFocusedGroup is ui.controls.speedbar.SpeedBar)
        {
            ui.controls.speedbar.SpeedBar speedbar = __currentFocusedGroup as ui.controls.speedbar.SpeedBar;
            NWBCFocusManager.Focus(speedbar._speedText);
        }

        else if (__currentFocusedGroup is ui.controls.ShellMenu)
        {
            NWBCFocusManager.Focus(((ui.controls.ShellMenu)__currentFocusedGroup)._menu);
        }
        // focus the last focused child if we have it
        else
        {
            // Generic path: the candidate is the element FocusManager last recorded as focused
            // inside the group. Failing that, it is the group itself when the group is focusable,
            // a tab stop and enabled.
            var focusedElement = __currentFocusedGroup == null ? null : FocusManager.GetFocusedElement(__currentFocusedGroup);
            if (focusedElement == null)
            {
                if (__currentFocusedGroup.Focusable
                    && KeyboardNavigation.GetIsTabStop(__currentFocusedGroup)
                    && __currentFocusedGroup.IsEnabled)
                    focusedElement = __currentFocusedGroup;
            }
            
            // Stays true when the candidate has no logical parent, templated parent or visual
            // parent. Such a detached candidate lets the Panel fallback below replace it.
            bool someFocuingLoigicIsAirbag = true;
            FrameworkElement fwFocusedElement = focusedElement as FrameworkElement;
            if (fwFocusedElement != null)
            {
                // A hidden, disabled or non-focusable candidate is dropped.
                if (!fwFocusedElement.IsVisible || !fwFocusedElement.IsEnabled || !fwFocusedElement.Focusable)
                {
                    fwFocusedElement = null;
                    focusedElement = null;
                }
            }
            if (fwFocusedElement != null)
            {
                if (fwFocusedElement.Parent != null) someFocuingLoigicIsAirbag = false;
                if (fwFocusedElement.TemplatedParent != null) someFocuingLoigicIsAirbag = false;
                if (someFocuingLoigicIsAirbag)
                {
                    DependencyObject parent = VisualTreeHelper.GetParent(fwFocusedElement);
                    if (parent != null) someFocuingLoigicIsAirbag = false;
                }
            }

            // For an ItemsControl the candidate must be one of its item containers. A Selector
            // instead uses the container at its SelectedIndex, or at 0 when nothing is selected.
            if (__currentFocusedGroup is ItemsControl)
            {
                if (focusedElement != null)
                {                    
                    int temp = (__currentFocusedGroup as ItemsControl).ItemContainerGenerator.IndexFromContainer(fwFocusedElement);
                    if (__currentFocusedGroup is Selector)
                    {
                        temp = ((Selector)__currentFocusedGroup).SelectedIndex;
                        if (temp == -1)
                            temp = 0;
                        focusedElement = (__currentFocusedGroup as ItemsControl).ItemContainerGenerator.ContainerFromIndex(temp) as IInputElement;
                    }                   

                    // A negative index means the candidate is not an item container of this
                    // control.
                    if (temp < 0)
                    {
                        focusedElement = null;
                    }
                    else
                    {
                        FocusManager.SetFocusedElement(__currentFocusedGroup, focusedElement);
                        someFocuingLoigicIsAirbag = false;
                    }
                }

                // Without a usable candidate, take the container at the selected index or 0,
                // falling back to a lookup by the item itself. A Selector that still has no
                // container is focused as a whole.
                if (focusedElement == null)
                {
                    // just take anything we can get ...
                    int temp = 0;
                    if (__currentFocusedGroup is Selector)
                    {
                        temp = ((Selector)__currentFocusedGroup).SelectedIndex;
                        if (temp == -1)
                            temp = 0;
                    }
                    focusedElement = (__currentFocusedGroup as ItemsControl).ItemContainerGenerator.ContainerFromIndex(temp) as IInputElement;

                    // if this value is still null, we may have a virtualizing panel
                    if (focusedElement == null && (__currentFocusedGroup as ItemsControl).Items.Count > 0)
                    {
                        object item = (__currentFocusedGroup as ItemsControl).Items[temp];

                        focusedElement = (__currentFocusedGroup as ItemsControl).ItemContainerGenerator.ContainerFromItem(item) as IInputElement;
                    }
                    if (focusedElement != null)
                    {
                        FocusManager.SetFocusedElement(__currentFocusedGroup, focusedElement);
                        someFocuingLoigicIsAirbag = false;
                    }
                    else if (__currentFocusedGroup is Selector)
                    {
                        focusedElement = __currentFocusedGroup;
                        someFocuingLoigicIsAirbag = false;
                    }

                }

            }

            if (__currentFocusedGroup != null)
            {
                // A Panel whose candidate is missing or detached falls back to its first child
                // that is focusable, enabled and visible.
                if ((focusedElement == null ||
                       someFocuingLoigicIsAirbag) &&
                       __currentFocusedGroup is Panel &&
                       (__currentFocusedGroup as Panel).Children.Count > 0)
                {
                    // just take anything we can get ...
                    foreach (UIElement element in ((Panel)__currentFocusedGroup).Children)
                    {
                        if (element.Focusable && element.IsEnabled && element.IsVisible)
                        {
                            FocusManager.SetFocusedElement(__currentFocusedGroup, element);
                            focusedElement = element;
                            break;
                        }
                    }
                }
                // A ListBox gives keyboard focus to the candidate when it is focusable; otherwise
                // it moves focus onward from the list or the candidate.
                if (__currentFocusedGroup is ListBox)
                {
                    if (focusedElement != null)
                    {
                        if (focusedElement.Focusable)
                        {
                            NWBCFocusManager.KeyboardFocus(focusedElement);
                        }
                        else if (!focusedElement.Focusable && focusedElement is Control && ((Control)focusedElement).IsTabStop)
                        {
                            __currentFocusedGroup.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
                        }
                        else if (focusedElement is FrameworkElement)
                        {
                            ((FrameworkElement)focusedElement).MoveFocus(request);
                        }
                    }
                    else
                    {
                        // With no candidate, the container of the selected item is used, or the
                        // first container when nothing is selected.
                        int temp = ((Selector)__currentFocusedGroup as ListBox).SelectedIndex;
                        if (temp == -1)
                            temp = 0;
                        FrameworkElement al = ((ListBox)__currentFocusedGroup).ItemContainerGenerator.ContainerFromIndex(temp) as FrameworkElement;
                        if (al.Focusable)
                        {
                            NWBCFocusManager.KeyboardFocus(focusedElement);
                        }
                        else
                        {
                            al.MoveFocus(request);
                        }
                    }
                }
                else
                {
                    // Other groups take keyboard focus themselves when focusable, and
                    // Keyboard.Focus returns the element holding focus afterwards. A non-focusable
                    // tab-stop control moves focus with a Next traversal. Otherwise the candidate
                    // receives keyboard focus.
                    if (__currentFocusedGroup.Focusable)
                    {
                        focusedElement = Keyboard.Focus(__currentFocusedGroup);
                    }
                    else if (!__currentFocusedGroup.Focusable && __currentFocusedGroup is Control && ((Control)__currentFocusedGroup).IsTabStop)
                    {
                        __currentFocusedGroup.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
                    }
                    else if (focusedElement != null)
                    {
                        NWBCFocusManager.KeyboardFocus(focusedElement);
                    }

                    // When no element is known yet, the request continues to the neighbouring
                    // group in its own direction while the hop limit allows.
                    if (focusedElement == null && ++loopIndex <= _keyboardNavigationGroups.Count + 1)
                    {
                        if (request.FocusNavigationDirection == FocusNavigationDirection.Next)
                            FocusNextGroup(__currentFocusedGroup);
                        else if (request.FocusNavigationDirection == FocusNavigationDirection.Previous)
                            FocusPreviousGroup(__currentFocusedGroup);
                    }
                }
            } 
        }

        if (__currentFocusedGroup != null)
        {
            NWBCFocusManager.LogFocus("NWBC FocusManager: Focus Group:" + __currentFocusedGroup.GetType()?.ToString());
        }

    }

    #endregion

    #region GroupNavigation
    
    /// <summary>
    /// Registers a group at a priority. A second call for the same group keeps its first priority
    /// and its single list entry. The list is re-sorted every time, and since List.Sort is not
    /// stable, groups with equal priority may swap places.
    /// </summary>
    internal void AddNavigationGroup(FrameworkElement group, int index)
    {
        if (!_groupPriority.ContainsKey(group))
        {
            _groupPriority.Add(group, index);
        }

        if (!_keyboardNavigationGroups.Contains(group))
        {
            _keyboardNavigationGroups.Add(group);
        }

        _keyboardNavigationGroups.Sort(new GroupComparer(_groupPriority));
    }
    #endregion

    #region IDisposable Support

    /// <summary>
    /// Clears both collections and drops all references to groups.
    /// </summary>
    public void Dispose()
    {
        _keyboardNavigationGroups.Clear();
        _keyboardNavigationGroups = null;
        __currentFocusedGroup = null;
        _groupPriority.Clear();
        _groupPriority = null;
    }
    #endregion  
        
    #region GroupNavigation
        
    /// <summary>
    /// Unregisters a group from both collections. An unknown group changes nothing, but the list is
    /// re-sorted anyway.
    /// </summary>
    public void RemoveNavigationGroup(FrameworkElement group)
    {
        if (_groupPriority.ContainsKey(group))
        {
            _groupPriority.Remove(group);
        }

        if (_keyboardNavigationGroups.Contains(group))
        {
            _keyboardNavigationGroups.Remove(group);
        }
        
        _keyboardNavigationGroups.Sort(new GroupComparer(_groupPriority));
    }
    #endregion
  }

  /// <summary>
  /// Orders groups ascending by the priority dictionary it shares with the manager, so later
  /// changes to that dictionary apply to the next sort.
  /// </summary>
  internal class GroupComparer : IComparer<FrameworkElement>
  {
    private Dictionary<FrameworkElement, int> _groupPriorities;

    public GroupComparer(Dictionary<FrameworkElement, int> prios)
    {
      _groupPriorities = prios;
    }

    /// <summary>
    /// Missing entries count as 0. Priorities 2 and 5 give -3, which places the first group ahead
    /// of the second.
    /// </summary>
    public int Compare(FrameworkElement x, FrameworkElement y)
    {
      int xPriority = _groupPriorities.ContainsKey(x) ? _groupPriorities[x] : 0;
      int yPriority = _groupPriorities.ContainsKey(y) ? _groupPriorities[y] : 0;

      return xPriority - yPriority;
    }
  }
}
