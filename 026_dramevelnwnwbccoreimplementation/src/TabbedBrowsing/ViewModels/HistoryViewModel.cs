/*
 * Backs a WPF history panel: history entries are loaded from HistoryManager for the chosen date
 * range and optional search text, wrapped in HistoryItemModel objects, and shown through a
 * ListCollectionView grouped by each item's GroupHeader. Each change to the query restarts a 500
 * ms one-shot timer, so a reload happens only once typing pauses; history changes, theme changes
 * and a new date range also trigger reloads. Data is fetched asynchronously and swapped into the
 * collection on the dispatcher, after which selection state is recomputed and a screen reader
 * announcement may be made. The command classes delete everything, delete the selected items or
 * toggle a whole group, and are switched on and off together with the view model through Activate
 * and Deactivate.
 */
using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.sqlite.Internals;
using dramevel.nw.nwbc.util.trace;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using Timer = System.Timers.Timer;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
  public class HistoryViewModel : CanvasViewModel
  {
    /// <summary>
    /// Source of the grouped view. Each refresh refills it in place with Clear plus AddRange
    /// instead of reassigning it, so the view built in the constructor stays attached to it.
    /// </summary>
    private RangeObservableCollection<HistoryItemModel> _historyItems = new RangeObservableCollection<HistoryItemModel>();
    private bool _isActive;
    private ListCollectionView _historyItemsView;
    private DeleteCompleteHistoryCommand _deleteCompleteHistoryCommand;
    private DeleteSelectedHistoryItemsCommand _deleteSelectedHistoryItemsCommand;
    private SelectGroupCommand _selectGroupCommand;

    /// <summary>
    /// Debounce timer for Query. AutoReset is switched off in the constructor, so it fires once
    /// after each 500 ms pause.
    /// </summary>
    private Timer _delayTimer = new Timer(500);

    private object _searchTaskStarted = false;

    private string _query = "";

    private string _historyLabel = Translation.Get(NwbcTextID.SH_HISTORY_TITLE);

    private string _searchHeader = Translation.Get(NwbcTextID.SH_HISTORY_SEARCH_RESULTS);

    private string _searchHistory = Translation.Get(NwbcTextID.SH_HISTORY_SEARCH);

    private string _timeIntervalFilter = Translation.Get(NwbcTextID.SH_HISTORY_TIME_INTERVAL);

    private string _noResults = Translation.Get(NwbcTextID.SH_HISTORY_RESULTS);

    private bool _historyViewActive = false;

    /// <summary>
    /// True when at least one loaded item is marked Selected. RequerySelectionState recomputes it,
    /// and DeleteSelectedHistoryItemsCommand reads it to decide whether it is enabled.
    /// </summary>
    internal bool _itemsSelected = false;

    private bool _resultsAvailable = true;

    private bool _searchActive = false;

    private bool _isLoading = false;

    private ObservableCollection<ComboBoxItem> _availableViews = new ObservableCollection<ComboBoxItem>();

    private ComboBoxItem _activeView;

    /// <summary>
    /// Static, so the date range last chosen in any instance is the one that every instance passes
    /// to HistoryManager.GetHistory.
    /// </summary>
    private static HistoryDatePattern _historyDatePattern;

    public ListCollectionView HistoryItemsView
    {
      get { return _historyItemsView; }
    }

    public DeleteCompleteHistoryCommand DeleteCompleteHistoryCommand
    {
      get { return _deleteCompleteHistoryCommand; }
    }

    public DeleteSelectedHistoryItemsCommand DeleteSelectedHistoryItemsCommand
    {
      get { return _deleteSelectedHistoryItemsCommand; }
    }

    public SelectGroupCommand SelectGroupCommand
    {
      get { return _selectGroupCommand; }
    }

    /// <summary>
    /// Groups the view by the "GroupHeader" property, builds the commands with translated labels,
    /// fills the date range list with five entries and subscribes to events. Activate must run
    /// before ActiveViewItem is set: the setter raises HistoryManager.HistoryChanged, and the
    /// handler that Activate subscribes turns that into the first load using the All pattern.
    /// </summary>
    public HistoryViewModel()
    {
      _historyItemsView = new ListCollectionView(_historyItems);

      PropertyGroupDescription groupDescription = new PropertyGroupDescription("GroupHeader");
      _historyItemsView.GroupDescriptions.Add(groupDescription);

      _deleteCompleteHistoryCommand = new DeleteCompleteHistoryCommand(this, Translation.Get(NwbcTextID.SH_DELETE_COMPLETE_HISTORY));
      _deleteSelectedHistoryItemsCommand = new DeleteSelectedHistoryItemsCommand(this, Translation.Get(NwbcTextID.SH_DELETE_BUTTON));
      _selectGroupCommand = new SelectGroupCommand(this, Translation.Get(NwbcTextID.SH_MARK_GOUP_FOR_DELETION));

      ComboBoxItem item = new ComboBoxItem { Content = new HistoryDatePatternItem(HistoryDatePattern.All) };
      AvailableViews.Add(item);

      AvailableViews.Add(new ComboBoxItem { Content = new HistoryDatePatternItem(HistoryDatePattern.Today) });
      AvailableViews.Add(new ComboBoxItem { Content = new HistoryDatePatternItem(HistoryDatePattern.Yesterday) });
      AvailableViews.Add(new ComboBoxItem { Content = new HistoryDatePatternItem(HistoryDatePattern.LastWeek) });
      AvailableViews.Add(new ComboBoxItem { Content = new HistoryDatePatternItem(HistoryDatePattern.OlderThanLastWeek) });

      _delayTimer.AutoReset = false;
      _delayTimer.Elapsed += _delayTimer_Elapsed;
      Activate();

      ActiveViewItem = item;
    }

    public bool HistoryViewActive
    {
      get
      {
        return _historyViewActive;
      }
      set
      {
        _historyViewActive = value;
        SendPropertyChanged("HistoryViewActive");
      }
    }

    private void _loadingAnimationTimer_Elapsed(object sender, ElapsedEventArgs e)
    {
      IsLoading = false;
    }

    /// <summary>
    /// Runs on a thread-pool thread when the debounce expires. A non-empty query switches on search
    /// mode before reloading; the Query setter already switched it off when the text was cleared.
    /// </summary>
    private void _delayTimer_Elapsed(object sender, ElapsedEventArgs e)
    {
      if (_query != "")
      {
        SearchActive = true;
      }
      RefreshHistory(_query);
    }

    /// <summary>
    /// Handler for HistoryManager.HistoryChanged. It reloads with the current query so that
    /// deletions and date range changes become visible.
    /// </summary>
    private void HistoryChanged(TransactionType obj)
    {
      using (new Footprint())
      {
        RefreshHistory(this.Query);
      }
    }

    internal override void ActivateCommands()
    {
      DeleteCompleteHistoryCommand.Activate();
      DeleteSelectedHistoryItemsCommand.Activate();
      SelectGroupCommand.Activate();
    }

    internal override void DeactivateCommands()
    {
      SelectGroupCommand.Deactivate();
      DeleteCompleteHistoryCommand.Deactivate();
      DeleteSelectedHistoryItemsCommand.Deactivate();
    }

    /// <summary>
    /// Marks the view as loading, stops the commands of the item models about to be discarded and
    /// fetches new ones. It then replaces the collection contents through Dispatcher.Invoke,
    /// because the collection is bound to WPF and this method is reached from timer and event
    /// threads. SearchHeader is raised again because its text contains the item count.
    /// </summary>
    private async Task RefreshHistory(string query)
    {
      using (new Footprint())
      {
        ResultsAvailable = false;
        _searchTaskStarted = true;

        IsLoading = true;

        foreach (var item in HistoryItems)
        {
          item.DeactivateCommands();
        }

        List<HistoryItemModel> historyViewModels = await GetHistoryData(query);

        App.Current.Dispatcher.Invoke(() =>
        {
          HistoryItems.Clear();
          HistoryItems.AddRange(historyViewModels);

          if (HistoryItems.Count == 0)
          {
            ResultsAvailable = false;
            IsLoading = false;
          }
          else
          {
            ResultsAvailable = true;
            IsLoading = false;
          }

          SendPropertyChanged("SearchHeader");
          RequerySelectionState();

          // Builds the spoken summary. In search mode with 3 hits it is "3 " plus the search
          // label, followed by the search timeframe text. Outside search mode with no hits it is
          // the timeframe text followed by the no-results text.
          if (ScreenReader.IsRunning)
          {
            string header = HistoryItems?.Count > 0 ? HistoryItems.Count.ToString() + " " + _searchHeader : _searchHeader;
            string title = SearchActive ? Translation.Get(NwbcTextID.SH_HISTORY_TITLE_SEARCH_ACC) : Translation.Get(NwbcTextID.SH_HISTORY_TITLE_HISTORY_ACC);
            string message = SearchActive ? (HistoryItems?.Count > 0 ? header : Translation.Get(NwbcTextID.SH_HISTORY_RESULTS)) + " " + GetAccTimeframeText(true) : HistoryItems?.Count > 0 ? GetAccTimeframeText(false) : this.GetAccTimeframeText(false) + Translation.Get(NwbcTextID.SH_HISTORY_NO_RESULTS_ACC);
            ReportPorgressForScreenReader(title, message);
          }
        });
      }
    }

    internal override void UnloadViewModel()
    {
      base.UnloadViewModel();
      Deactivate();
    }

    /// <summary>
    /// Stops at the first selected item. CommandManager.InvalidateRequerySuggested makes WPF query
    /// the commands again, so the delete-selected button follows the new state.
    /// </summary>
    internal void RequerySelectionState()
    {
      _itemsSelected = false;
      foreach (HistoryItemModel item in HistoryItems)
      {
        if (item.Selected)
        {
          _itemsSelected = true;
          break;
        }
      }
      CommandManager.InvalidateRequerySuggested();
    }

    /// <summary>
    /// Only a real change has any effect. Each change restarts the debounce timer, so typing "abc"
    /// quickly gives one reload 500 ms after the last key, not three.
    /// </summary>
    public string Query
    {
      get { return _query; }
      set
      {
        if (_query != value)
        {
          _query = value;
          if (_query == "")
          {
            SearchActive = false;
          }
          SendPropertyChanged("Query");

          _delayTimer.Stop();
          _delayTimer.Start();
        }
      }
    }

    public RangeObservableCollection<HistoryItemModel> HistoryItems
    {
      get
      {
        return _historyItems;
      }
      set
      {
        _historyItems = value;
        SendPropertyChanged("HistoryItems");
      }
    }

    public string HistoryLabel
    {
      get { return _historyLabel; }
      set
      {
        _historyLabel = value;
        SendPropertyChanged("HistoryLabel");
      }
    }

    /// <summary>
    /// Prefixes the result count: 12 items give "12 " followed by the label, and with no items the
    /// label is returned alone. The setter stores only the label part.
    /// </summary>
    public string SearchHeader
    {
      get { return (HistoryItems?.Count > 0 ? HistoryItems.Count.ToString() + " " + _searchHeader : _searchHeader); }
      set
      {
        _searchHeader = value;
        SendPropertyChanged("SearchHeader");
      }
    }

    public string SearchHistory
    {
      get { return _searchHistory; }
      set
      {
        _searchHistory = value;
        SendPropertyChanged("SearchHistory");
      }
    }

    public string TimeIntervalFilter
    {
      get
      {
        return _timeIntervalFilter;
      }
      set
      {
        _timeIntervalFilter = value;
        SendPropertyChanged("TimeIntervalFilter");
      }
    }

    /// <summary>
    /// Announces message through the active CanvasWindow when message.IsSet() holds and such a
    /// window exists; only message is spoken.
    /// </summary>
    public void ReportPorgressForScreenReader(string title, string message)
    {
      if (message.IsSet() && CanvasWindow.ActiveWindow != null)
      {
        CanvasWindow.ActiveWindow.AnnounceTextToScreenReader(message);
      }
    }

    public string NoResults 
    { 
      get 
      { 
        return _noResults; 
      }
      set
      {
        _noResults = value;
        SendPropertyChanged("NoResults");
      }
    }

    public bool ResultsAvailable 
    { 
      get 
      {
        return _resultsAvailable;
      }
      set
      {
        _resultsAvailable = value;
        SendPropertyChanged("ResultsAvailable");
      }
    }

    /// <summary>
    /// Plain flag without change notification. It guards Activate and Deactivate so that handlers
    /// are added or removed only once.
    /// </summary>
    public bool IsActive
    {
      get
      {
        return _isActive;
      }
      set
      {
        _isActive = value;
      }
    }

    public bool SearchActive
    {
      get
      {
        return _searchActive;
      }
      set
      {
        _searchActive = value;
        SendPropertyChanged("SearchActive");
      }
    }

    public bool IsLoading
    {
      get
      {
        return _isLoading;
      }
      set
      {
        _isLoading = value;
        SendPropertyChanged("IsLoading");
      }
    }

    public ObservableCollection<ComboBoxItem> AvailableViews
    {
      get
      {
        return _availableViews;
      }
      set
      {
        _availableViews = value;
      }
    }

    /// <summary>
    /// Ignores a repeated selection and null. For a date pattern entry it stores the pattern in the
    /// static field, then raises HistoryManager.HistoryChanged with UPDATE, which reloads every
    /// subscribed view. The property change is raised only in that branch.
    /// </summary>
    public ComboBoxItem ActiveViewItem
    {
      get
      {
        return _activeView;
      }
      set
      {
        if (value != _activeView)
        {
          _activeView = value;
          if (_activeView != null)
          {
            if ((_activeView.Content as HistoryDatePatternItem) != null)
            {
              _historyDatePattern = (_activeView.Content as HistoryDatePatternItem).Pattern;
              if (HistoryManager.HistoryChanged != null)
              {
                HistoryManager.HistoryChanged(TransactionType.UPDATE);
              }
              SendPropertyChanged("ActiveViewItem");
            }
          }
        }
      }
    }

    /// <summary>
    /// Reads the selected ComboBoxItem, a WPF object, through Dispatcher.Invoke. Invoke blocks
    /// until the delegate has run, so message is filled in before it is returned; called from the
    /// UI thread, as in RefreshHistory, the delegate runs directly. With no pattern entry selected,
    /// it returns an empty string.
    /// </summary>
    private string GetAccTimeframeText(bool isSearch)
    {
      string message = "";
      App.Current.Dispatcher.Invoke(() =>
      {
        if (_activeView != null)
        {
          HistoryDatePatternItem activeDatePattern = _activeView.Content as HistoryDatePatternItem;
          if (activeDatePattern != null)
          {
            // Maps each date range to its screen reader text, using the search variant when
            // isSearch is true. All and any unlisted pattern fall through to the All text.
            switch (activeDatePattern.Pattern)
            {
              case HistoryDatePattern.LastWeek:
                message = isSearch ? Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_LASTWEEK_ACC_SEARCH) : Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_LASTWEEK_ACC);
                break;
              case HistoryDatePattern.OlderThanLastWeek:
                message = isSearch ? Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_OLDER_ACC_SEARCH) : Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_OLDER_ACC);
                break;
              case HistoryDatePattern.Today:
                message = isSearch ? Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_TODAY_ACC_SEARCH) : Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_TODAY_ACC);
                break;
              case HistoryDatePattern.Yesterday:
                message = isSearch ? Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_YESTERDAY_ACC_SEARCH) : Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_YESTERDAY_ACC);
                break;
              default:
                message = isSearch ? Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_ALL_ACC_SEARCH) : Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_ALL_ACC);
                break;
            }
          }
        }
      });
      return message;
    }

    /// <summary>
    /// Reverses Activate by disabling the commands and removing the translation, history and theme
    /// handlers, so an unloaded view stops reloading. It also detaches the debounce timer handler.
    /// </summary>
    public void Deactivate()
    {
      if (IsActive)
      {
        DeactivateCommands();
        Translation.Refilled -= TranslateTexts;
        HistoryManager.HistoryChanged -= HistoryChanged;
        IsActive = false;
        _delayTimer.Elapsed -= _delayTimer_Elapsed;
        ThemeManager.CurrentInstance.ThemeChanged -= ThemeManager_ThemeChanged;
      }
    }

    /// <summary>
    /// Subscribes to translation refills, history changes and theme changes. The constructor calls
    /// it, so a new instance starts out active.
    /// </summary>
    public void Activate()
    {
      if (!IsActive)
      {
        ActivateCommands();
        Translation.Refilled += TranslateTexts;
        IsActive = true;
        HistoryManager.HistoryChanged += HistoryChanged;
        ThemeManager.CurrentInstance.ThemeChanged += ThemeManager_ThemeChanged;
      }
    }

    /// <summary>
    /// Reloads with the current query when the theme changes, which rebuilds every item model.
    /// </summary>
    private void ThemeManager_ThemeChanged(object sender, EventArgs e)
    {
      using (new Footprint())
      {
        RefreshHistory(this.Query);
      }
    }

    /// <summary>
    /// Re-reads all label texts after translations are reloaded. For the date range entries it only
    /// clears the cached text, so each HistoryDatePatternItem translates again the next time
    /// ToString is called.
    /// </summary>
    private void TranslateTexts()
    {
      HistoryLabel = Translation.Get(NwbcTextID.SH_HISTORY_TITLE);
      SearchHeader = Translation.Get(NwbcTextID.SH_HISTORY_SEARCH_RESULTS);
      SearchHistory = Translation.Get(NwbcTextID.SH_HISTORY_SEARCH);
      _deleteCompleteHistoryCommand.Description = Translation.Get(NwbcTextID.SH_DELETE_COMPLETE_HISTORY);
      _deleteSelectedHistoryItemsCommand.Description = Translation.Get(NwbcTextID.SH_DELETE_MULTIPLE_HISTORY_ITEMS);
      TimeIntervalFilter = Translation.Get(NwbcTextID.SH_HISTORY_TIME_INTERVAL);

      foreach (ComboBoxItem item in AvailableViews)
      {
        HistoryDatePatternItem i = item.Content as HistoryDatePatternItem;
        i?.UpdateTranslation();
      }
    }

    /// <summary>
    /// Passes true and false to HistoryManager.DeleteHistory. No reload is started here.
    /// </summary>
    internal async Task DeleteCompleteHistory()
    {
      using (new Footprint())
      {
        await HistoryManager.DeleteHistory(true, false);
      }
    }

    /// <summary>
    /// Wraps the single item in a list for HistoryManager.DeleteHistoryItems.
    /// </summary>
    internal async Task DeleteSingleHistoryItem(HistoryItem item)
    {
      IList<HistoryItem> items = new List<HistoryItem>();
      items.Add(item);
      await HistoryManager.DeleteHistoryItems(items);
    }

    /// <summary>
    /// Rebuilds a navigation node on the active primary connection from the stored title, URL and
    /// type. A stored post body is attached again, so the entry is requested with the same body,
    /// and the navigation mode is Search.
    /// </summary>
    internal async Task NavigateHistoryItem(HistoryItemModel itemModel)
    {
      using (new Footprint())
      {
        MutableNode node = new MutableNode(FederatedRuntime.INSTANCE.ActivePrimaryConnection, itemModel.Title, null, itemModel.Url, itemModel.Type);
        string postbody = itemModel._historyItem.PostBody;
        NavigationContext navContext = new NavigationContext(node);

        if (postbody.IsSet())
        {
          navContext.Postbody = new Postbody(postbody);
        }
        
        navContext.NavigationMode = LsapiNavMode.Search;
        await App.Current.NavigationController.Navigate(navContext);
      }
    }

    /// <summary>
    /// Fetches items for the static date pattern and the query, telling HistoryManager whether the
    /// active connection is an HttpConnection. Outside search mode each model's group header is the
    /// long date of reference. Because reference starts 90 days ahead and only ever moves back to
    /// an earlier item date, items ordered newest first get one header per day. In search mode all
    /// items share one header, such as "5 " plus the search label. Any exception is logged and null
    /// is returned.
    /// </summary>
    internal async Task<List<HistoryItemModel>> GetHistoryData(string query)
    {
      using (new Footprint())
      {
        try
        {
          bool isHttpRuntime = FederatedRuntime.INSTANCE.ActivePrimaryConnection is HttpConnection;
          IList<HistoryItem> items = await HistoryManager.GetHistory(_historyDatePattern, query, isHttpRuntime);

          DateTime reference = DateTime.Now.AddDays(90);
          List<HistoryItemModel> viewModels = new List<HistoryItemModel>();

          String searchResult = "";
          if (items != null && items.Count > 0)
          {
            searchResult = items.Count.ToString() + " " + _searchHeader;
          }
          else
          {
            searchResult = _searchHeader;
          }

          foreach (HistoryItem item in items)
          {
            if (item.Timestamp.Date < reference.Date)
            {
              reference = item.Timestamp.Date;
            }
            string resultType = "";

            if (!SearchActive)
            {
              resultType = reference.ToLongDateString();
            }
            else
            {
              resultType = searchResult;
            }  
          
            // Models are activated before being handed over; RefreshHistory deactivates them again
            // when they are replaced.
            HistoryItemModel model = new HistoryItemModel(this, item, resultType);
            model.ActivateCommands();
            viewModels.Add(model);
          }

          return viewModels;
        }
        catch (Exception e)
        {
          Log.LogException(e, "GetHistoryData2 failed");
        }
        return null;
      }
    }
  }

  /// <summary>
  /// Deletes the whole history. It is enabled whenever the command is active and has a view model.
  /// </summary>
  public class DeleteCompleteHistoryCommand : CommandModel
  {
    private readonly HistoryViewModel _viewModel;

    public DeleteCompleteHistoryCommand(HistoryViewModel viewModel, string description) : base(description)
    {
      _viewModel = viewModel;
    }

    public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
    {
      if (IsActive && _viewModel != null)
      {
        e.CanExecute = true;
      }
      else
      {
        e.CanExecute = false;
      }
      e.Handled = true;
    }

    /// <summary>
    /// Runs the deletion on the thread pool through Task.Run, so the UI thread does not wait; the
    /// command returns without awaiting that task.
    /// </summary>
    public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
    {
      using (new Footprint())
      {
        Task.Run(async () =>
        {
          await _viewModel.DeleteCompleteHistory();
        });
      }
    }
  }

  /// <summary>
  /// Selects or clears every item of one group. The sender is expected to be a CheckBox whose
  /// DataContext is the CollectionViewGroup created by the GroupHeader grouping, and its checked
  /// state decides which way the items are set.
  /// </summary>
  public class SelectGroupCommand : CommandModel
  {
    private readonly HistoryViewModel _viewModel;

    public SelectGroupCommand(HistoryViewModel viewModel, string description) : base(description)
    {
      _viewModel = viewModel;
    }

    public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
    {
      if (IsActive && _viewModel != null)
      {
        e.CanExecute = true;
      }
      else
      {
        e.CanExecute = false;
      }
      e.Handled = true;
    }

    public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
    {
      if ((sender as CheckBox).IsChecked.Value)
      {
        var items = ((CollectionViewGroup) (sender as CheckBox).DataContext).Items;
        foreach (var item in items)
        {
          (item as HistoryItemModel).Selected = true;
        }
      }
      else
      {
        var items = ((CollectionViewGroup)(sender as CheckBox).DataContext).Items;
        foreach (var item in items)
        {
          (item as HistoryItemModel).Selected = false;
        }
      }
    }
  }

  public class DeleteSelectedHistoryItemsCommand : CommandModel
  {
    private readonly HistoryViewModel _viewModel;

    public DeleteSelectedHistoryItemsCommand(HistoryViewModel viewModel, string description) : base(description)
    {
      _viewModel = viewModel;
    }

    /// <summary>
    /// Enabled only while some item is selected, as RequerySelectionState records in
    /// _itemsSelected.
    /// </summary>
    public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
    {
      if (IsActive && _viewModel != null && _viewModel._itemsSelected)
      {
        e.CanExecute = true;
      }
      else
      {
        e.CanExecute = false;
      }
      e.Handled = true;
    }

    public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
    {
      using (new Footprint())
      {
        // On the thread pool, collects the underlying HistoryItem of each selected model and
        // deletes them all in one call.
        Task.Run(async () =>
        {
          IList<HistoryItem> items = new List<HistoryItem>();
          foreach (HistoryItemModel item in _viewModel.HistoryItems)
          {
            if (item.Selected)
            {
              items.Add(item._historyItem);
            }
          }
          await HistoryManager.DeleteHistoryItems(items);
        });
      }
    }
  }

  /// <summary>
  /// One entry of the date range list. The list shows it through ToString.
  /// </summary>
  public class HistoryDatePatternItem
  {
    private HistoryDatePattern _pattern;
    private string _translatedString;

    public HistoryDatePatternItem(HistoryDatePattern pattern)
    {
      _pattern = pattern;
    }

    public HistoryDatePattern Pattern
    {
      get
      {
        return _pattern;
      }
      set
      {
        _pattern = value;
      }
    }

    public void UpdateTranslation()
    {
      _translatedString = null;
    }

    /// <summary>
    /// Caches the translated label until UpdateTranslation clears it, after which the next call
    /// reads the current language. An unlisted pattern yields the fixed text "All".
    /// </summary>
    public override string ToString()
    {
      if (!string.IsNullOrEmpty(_translatedString))
      {
        return _translatedString;
      }

      switch (_pattern)
      {
        case HistoryDatePattern.All:
          _translatedString = Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_ALL);
          break;
        case HistoryDatePattern.LastWeek:
          _translatedString = Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_LASTWEEK);
          break;
        case HistoryDatePattern.OlderThanLastWeek:
          _translatedString = Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_OLDER);
          break;
        case HistoryDatePattern.Today:
          _translatedString = Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_TODAY);
          break;
        case HistoryDatePattern.Yesterday:
          _translatedString = Translation.Get(NwbcTextID.SH_HISTORY_PATTERN_YESTERDAY);
          break;
        default:
          _translatedString = "All";
          break;
      }
      return _translatedString;
    }
  }

  /// <summary>
  /// Returns the bound value unchanged. ConvertBack throws NotSupportedException, so the converter
  /// only works in one-way bindings.
  /// </summary>
  class ListViewItemspresenterActualWidthToConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
      return value;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
      throw new NotSupportedException();
    }
  }
}
