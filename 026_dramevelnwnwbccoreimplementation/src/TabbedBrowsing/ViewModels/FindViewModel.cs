/*
 * Drives the find bar of the tabbed browser. The search text, option checkboxes and counter are
 * kept here and mirrored into the current tab, and each change stops, restarts or continues a find
 * on that tab's SapBrowserCanvas2. TriggerFind hands the input and UsedMatchOptions to the canvas,
 * and tells it through the tab's IsFirstFind flag whether a find has already run; StopFind clears
 * the marks and sets that flag again. Position and match count come back through the two Browser
 * handlers and are shown through SelectionCount. Labels reload whenever translations are refilled,
 * until Deactivate unsubscribes.
 */
using System.Collections.Generic;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
	{
	public class FindViewModel : ViewModel
		{
		private FindNextItemCommand _findNextItemCommand;
		private FindPreviousItemCommand _findPreviousItemCommand;

		private string _findLabelText = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FINDLABELTEXT);
		private string _findInitialText = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FINDINITIALTEXT);

		private string _nextCommandDescription = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FINDNEXT);
		private string _previousCommandDescription = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FINDPREVIOUS);

		private string _noResults = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FIND_NO_RESULTS);
		private string _selectionCount = "";
		private string _findInput;
		internal static object LockObject = new object();
		private List<SearchFeatures> _searchFeatureList;
		private bool _highlightAllChecked;
		private bool _matchCaseChecked;
		private bool _wholeWordChecked;

		private readonly TabbedViewModel _tabbedViewModel;
		private int _currentPosition;
		private int _matchCount;
		/// <summary>
		/// Option list passed to every find; the three checkbox setters add or remove their entry
		/// to keep it in step with the checkboxes.
		/// </summary>
		internal List<MatchOptions> UsedMatchOptions = new List<MatchOptions>();
		/// <summary>
		/// Static, so shared by all instances. While it is true, the FindInput setter neither stops
		/// the running find nor starts a new one, and it resets the flag to false on every path.
		/// </summary>
		internal static bool SetByTabChange = false;

		/// <summary>
		/// Setting HighlightAllChecked through the property adds HIGHLIGHT_ALL to UsedMatchOptions;
		/// TriggerFind does nothing yet because there is no input.
		/// </summary>
		public FindViewModel(TabbedViewModel tabbedViewModel)
			{
			_tabbedViewModel = tabbedViewModel;
			_findNextItemCommand = new FindNextItemCommand(this, _nextCommandDescription);
			_findPreviousItemCommand = new FindPreviousItemCommand(this, _previousCommandDescription);
			TranslateTexts();
			dramevel.nw.nwbc.translation.api.Translation.Refilled += TranslateTexts;

			// For actual function, stated default to true
			HighlightAllChecked = true;
			}

		public string FindLabelText
			{
			get
				{
				return _findLabelText;
				}
			}

		public string FindInitialText
			{
			get
				{
				return _findInitialText;
				}
			}

		public FindNextItemCommand FindNextItem
			{
			get
				{
				return _findNextItemCommand;
				}
			}

		public FindPreviousItemCommand FindPreviousItem
			{
			get
				{
				return _findPreviousItemCommand;
				}
			}

		public string CloseToolTip { get; set; }
		public string MatchCaseLabel { get; set; }
		public string MatchWholeWordLabel { get; set; }
		public string HighlightAllLabel { get; set; }
		public string OptionsHeader { get; set; }

		/**
        * get if the find is visible
        */

		public bool FindVisible
			{
			get
				{
				// Visible only when the tab's flag is set and its canvas is a SapBrowserCanvas2; a
				// null anywhere in the chain gives false.
				bool isBrowserCanvas = _tabbedViewModel?.CurrentTab?.FetchCanvasContainer()?.Canvas is SapBrowserCanvas2;
				return _tabbedViewModel?.CurrentTab?.FindVisible == true && isBrowserCanvas;
				}
			set
				{
				// The value is written only when it differs, the canvas is a SapBrowserCanvas2 and
				// that canvas allows a search bar; otherwise the request is dropped and no
				// notification is sent.
				if (_tabbedViewModel?.CurrentTab?.FindVisible != value)
					{
					var sapBrowserCanvas = _tabbedViewModel?.CurrentTab?.FetchCanvasContainer()?.Canvas as SapBrowserCanvas2;
					if (sapBrowserCanvas != null)
						{
						// Double-check it is allowed to have a search bar
						if (sapBrowserCanvas.DisplaySearchBar)
							{
							_tabbedViewModel.CurrentTab.FindVisible = value;
							// notify bindings
							SendPropertyChanged("FindVisible");
							}
						}
					}
				}
			}

		public string SelectionCount
			{
			get
				{
				// Built from position and count: position 2 of 5 matches gives "2/5", and a count
				// of zero or less shows the translated no-results text.
				if (MatchCount > 0)
					{
					_selectionCount = CurrentPosition + "/" + MatchCount;
					}
				else
					{
					_selectionCount = _noResults;
					}
				return _selectionCount;
				}
			}

		public string FindInput
			{
			get
				{
				return _findInput;
				}
			set
				{
				// Extending the earlier text, for example from "ab" to "abc", keeps the browser
				// find running; any other change between two set values stops it first so old
				// marks are cleared.
				if (value.IsSet() && _findInput.IsSet() && !value.StartsWith(_findInput) && !SetByTabChange)
					{
					StopFind();
					}
				// Any real change of text makes the next TriggerFind a fresh search rather than a
				// continuation.
				if (_findInput != value)
					{
					IsFirstTriggeredFindInTab = true;
					}
				_findInput = value;
				// Blank input zeroes the counter and returns before the text is stored in the tab,
				// announced or searched.
				if (Validate.IsNullOrWhiteSpace(_findInput))
					{
					MatchCount = 0;
					CurrentPosition = 0;
					FindViewModel.SetByTabChange = false;
					return;
					}

				_tabbedViewModel.Tabs.CurrentTab.FindText = _findInput;
				SendPropertyChanged("FindInput");
				// On a tab switch the text is only restored; no forward search is started.
				if (!SetByTabChange)
					{
					TriggerFind(true);
					}
				FindViewModel.SetByTabChange = false;

				}
			}
		/// <summary>
		/// Stored on the current tab rather than here, so each tab remembers whether its next find
		/// is a new search; a current tab must exist.
		/// </summary>
		internal bool IsFirstTriggeredFindInTab
			{
			get
				{
				return _tabbedViewModel.CurrentTab.IsFirstFind;
				}
			set
				{
				_tabbedViewModel.CurrentTab.IsFirstFind = value;
				}
			}

		public bool MatchCaseVisible
			{
			get
				{
				return SearchFeatureList?.Contains(SearchFeatures.MATCH_CASE) ?? false;
				}
			}

		public bool WholeWordVisible
			{
			get
				{
				return SearchFeatureList?.Contains(SearchFeatures.MATCH_WHOLE_WORD) ?? false;
				}
			}

		public bool HighlightAllVisible
			{
			get
				{
				return SearchFeatureList?.Contains(SearchFeatures.HIGHLIGHT_ALL) ?? false;
				}
			}

		public bool OnlySingleOptionAvailable
			{
			get
				{
				// True when exactly one option is visible. Only MatchCase gives true, MatchCase
				// with HighlightAll gives false, and none visible gives false.
				return (!MatchCaseVisible && (WholeWordVisible ^ HighlightAllVisible)) || (MatchCaseVisible && (!WholeWordVisible && !HighlightAllVisible));
				}
			}

		internal List<SearchFeatures> SearchFeatureList
			{
			get
				{
				return _searchFeatureList;
				}
			// The visibility properties are computed from this list, so each of them is announced
			// when the list is replaced.
			set
				{
				_searchFeatureList = value;
				SendPropertyChanged("MatchCaseVisible");
				SendPropertyChanged("WholeWordVisible");
				SendPropertyChanged("HighlightAllVisible");
				SendPropertyChanged("OnlySingleOptionAvailable");
				}
			}

		public bool HighlightAllChecked
			{
			get
				{
				return _highlightAllChecked;
				}
			// Every assignment, even with an unchanged value, stops and re-runs the find.
			set
				{
				_highlightAllChecked = value;
				if (_highlightAllChecked)
					{
					UsedMatchOptions.Add(MatchOptions.HIGHLIGHT_ALL);
					}
				else if (UsedMatchOptions.Contains(MatchOptions.HIGHLIGHT_ALL))
					{
					UsedMatchOptions.Remove(MatchOptions.HIGHLIGHT_ALL);
					}

				SendPropertyChanged("HighlightAllChecked");
				// the browser needs to stop find for highlight all changing
				StopFind();
				TriggerFind(true);
				}
			}

		public bool MatchCaseChecked
			{
			get
				{
				return _matchCaseChecked;
				}
			set
				{
				// Only a real change stops the browser find and forces a fresh search; assigning
				// the same value again just triggers a continuation.
				if (_matchCaseChecked != value)
					{
					StopFind();
					IsFirstTriggeredFindInTab = true;
					}

				_matchCaseChecked = value;
				if (_matchCaseChecked)
					{
					UsedMatchOptions.Add(MatchOptions.MATCH_CASE);
					}
				else if (UsedMatchOptions.Contains(MatchOptions.MATCH_CASE))
					{
					UsedMatchOptions.Remove(MatchOptions.MATCH_CASE);
					}

				SendPropertyChanged("MatchCaseChecked");
				TriggerFind(true);
				}
			}

		public bool WholeWordChecked
			{
			get
				{
				return _wholeWordChecked;
				}
			set
				{
				// Like HighlightAllChecked, every assignment stops and restarts the find.
				_wholeWordChecked = value;
				if (_wholeWordChecked)
					{
					UsedMatchOptions.Add(MatchOptions.MATCH_WHOLE_WORD);
					}
				else if (UsedMatchOptions.Contains(MatchOptions.MATCH_WHOLE_WORD))
					{
					UsedMatchOptions.Remove(MatchOptions.MATCH_WHOLE_WORD);
					}

				SendPropertyChanged("WholeWordChecked");
				StopFind();
				TriggerFind(true);
				}
			}


		/// <summary>
		/// The IsActive guard keeps repeated calls from deactivating the commands or unsubscribing
		/// twice.
		/// </summary>
		public void Deactivate()
			{
			if (IsActive)
				{
				DeactivateCommands();

				dramevel.nw.nwbc.translation.api.Translation.Refilled -= TranslateTexts;
				IsActive = false;
				}
			}

		public void Activate()
			{
			if (!IsActive)
				{
				ActivateCommands();

				IsActive = true;
				}
			}


		/// <summary>
		/// The FindVisible getter reads state held by the current tab, which can change without
		/// this view model's setter running, so bindings are told to read it again.
		/// </summary>
		internal void UpdateFindVisibility()
				{
				SendPropertyChanged("FindVisible");
				}

		
		/// <summary>
		/// Passes the negated first-find flag as the last argument, so the canvas is told whether a
		/// find already ran in this tab. The flag is then cleared so later calls page through
		/// results. The flag is cleared even when no browser canvas exists.
		/// </summary>
		internal void TriggerFind(bool forward)
					{
					if (_findInput.IsSet())
						{
						var sapBrowserCanvas = _tabbedViewModel?.CurrentTab?.FetchCanvasContainer()?.Canvas as SapBrowserCanvas2;
						sapBrowserCanvas?.Find(_findInput, UsedMatchOptions, forward, !IsFirstTriggeredFindInTab);
						IsFirstTriggeredFindInTab = false;
						}
					}
				
		
		/// <summary>
		/// For a first search only the counter is zeroed; otherwise the browser find is stopped and
		/// started again forward from a fresh state.
		/// </summary>
		internal void ResetFind(bool isFirstSearch)
				{
				if (isFirstSearch)
					{
					CurrentPosition = 0;
					MatchCount = 0;
					return;
					}
				StopFind();
				TriggerFind(true);
				}

		/// <summary>
		/// Auto-properties such as CloseToolTip raise no notification of their own, so each label
		/// is announced here. SelectionCount reads _noResults on its next evaluation.
		/// </summary>
		private void TranslateTexts()
			{
			_findLabelText = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FINDLABELTEXT);
			_findInitialText = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FINDINITIALTEXT);
			_nextCommandDescription = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FINDNEXT);
			_previousCommandDescription = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FINDPREVIOUS);
			CloseToolTip = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_CLOSE_FIND);
			_noResults = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FIND_NO_RESULTS);
			MatchCaseLabel = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FIND_MATCH_CASE);
			MatchWholeWordLabel = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FIND_WHOLE_WORD);
			HighlightAllLabel = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_FIND_HIGHLIGHT_ALL);
			OptionsHeader = dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_SETTINGS_TITLE);
			SendPropertyChanged("FindLabelText");
			SendPropertyChanged("FindInitialText");
			SendPropertyChanged("CloseToolTip");
			SendPropertyChanged("MatchCaseLabel");
			SendPropertyChanged("MatchWholeWordLabel");
			SendPropertyChanged("HighlightAllLabel");
			SendPropertyChanged("OptionsHeader");
			}

		internal override void DeactivateCommands()
			{
			FindNextItem.Deactivate();
			FindPreviousItem.Deactivate();
			}

		internal override void ActivateCommands()
			{
			FindNextItem.Activate();
			FindPreviousItem.Activate();
			}

		/**
         * Hide and stop find panel
         * */
		internal void CollapseFindPanel()
			{
			// Hides through the property so the canvas checks apply, then clears the marks;
			// zeroing the counter also writes zeros into the current tab.
			FindVisible = false;
			StopFind();
			CurrentPosition = 0;
			MatchCount = 0;
			}

		/**
         * Stop browser find by clearing up the marks
         * */
		internal void StopFind()
			{
			// Acts only on a browser canvas. Resetting the first-find flag makes the next
			// TriggerFind a new search instead of a continuation.
			if (_tabbedViewModel?.CurrentTab?.FetchCanvasContainer()?.Canvas is SapBrowserCanvas2)
				{
				IsFirstTriggeredFindInTab = true;
				var sapBrowserCanvas = _tabbedViewModel?.CurrentTab?.FetchCanvasContainer()?.Canvas as SapBrowserCanvas2;
				sapBrowserCanvas?.StopFinding();
				}
			}
		/// <summary>
		/// The CurrentPosition setter mirrors the reported position into the tab and refreshes
		/// SelectionCount.
		/// </summary>
		public void BrowserFindOnSelectionChanged(object sender, int currentPosition)
			{
			CurrentPosition = currentPosition;
			}

		/// <summary>
		/// The MatchCount setter mirrors the reported count into the tab and refreshes
		/// SelectionCount.
		/// </summary>
		public void BrowserFindOnMatchCountChanged(object sender, int matchCount)
			{
			MatchCount = matchCount;
			}

		/// <summary>
		/// Mirrored into the current tab when one exists; with no tab the write is skipped, but
		/// SelectionCount is still announced.
		/// </summary>
		internal int CurrentPosition
			{
			get
				{
				return _currentPosition;
				}
			set
				{
				_currentPosition = value;
				if (_tabbedViewModel.Tabs.CurrentTab != null)
					{
					_tabbedViewModel.Tabs.CurrentTab.FindPosition = value;
					}
				SendPropertyChanged("SelectionCount");
				}
			}

		internal int MatchCount
			{
			get
				{
				return _matchCount;
				}
			set
				{
				_matchCount = value;
				if (_tabbedViewModel.Tabs.CurrentTab != null)
					{
					_tabbedViewModel.Tabs.CurrentTab.FindMatches = value;
					}
				SendPropertyChanged("SelectionCount");
				}
			}

		/// <summary>
		/// Plain flag with no change notification; Activate and Deactivate use it to ignore
		/// repeated calls.
		/// </summary>
		private bool _isActive;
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
		}
	}
