/*
 * Backs a popup window that lists connection records in a GridView-based ListView, with an
 * optional workspace tree view beside it, and keeps one instance open at a time. The constructor
 * creates the SystemselectionScreenViewModel, makes it the window content and subscribes to its
 * DemandSelection and DemandSelections events. Those events lead to selection, scrolling and
 * keyboard focus of rows, but only once the list's item containers have been generated. Column
 * order comes from configuration. Sort state and column widths are kept in the view model, and the
 * typed filter decides which rows are shown. Layout is restored after five named elements have
 * each raised Loaded, and closing persists settings, saves a dirty landscape and clears the
 * content.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.FocusHandling;
using dramevel.nw.nwbc.core.implementation.LogonPad.Models;
using dramevel.nw.nwbc.core.implementation.LogonPad.ViewModels;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using System.Windows.Controls.Primitives;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Views
{
	public partial class SystemSelectionScreen : PopupBase, INotifyPropertyChanged
	{
		/// <summary>
		/// Passed to the view model's LogOn in Logon; GetSystemSelector can change it on a reused
		/// window, but the view model keeps the value it was constructed with.
		/// </summary>
		private bool _reconnectNeeded;
		private SystemselectionScreenViewModel _viewModel;
		/// <summary>
		/// The single open window; GetSystemSelector sets it and OnClosed clears it.
		/// </summary>
		private static SystemSelectionScreen INTANCE;

		/// <summary>
		/// Returns the open window with its reconnect flag updated, or builds a new one when no
		/// window is open.
		/// </summary>
		public static SystemSelectionScreen GetSystemSelector(bool reconnectNeeded)
		{
			if (INTANCE != null)
			{
				INTANCE._reconnectNeeded = reconnectNeeded;
	            return INTANCE;
			}
            INTANCE = new SystemSelectionScreen(reconnectNeeded);
            return INTANCE;
		}

	    private SystemSelectionScreen() : this(false)
	    {
	    }

	    private string _txtWindowClose;

		/// <summary>
		/// Filled by SortColumns: from configured column name to its position in the GridView.
		/// Header loading uses it to find the stored sort column.
		/// </summary>
		private Dictionary<string, int> _sortByToColumnIndex = new Dictionary<string, int>();
		/// <summary>
		/// Reverse of _sortByToColumnIndex, from GridView position to the property name that Sort
		/// passes to its SortDescription.
		/// </summary>
		private Dictionary<int, string> _sortColumnIndexToSortedBy = new Dictionary<int, string>();
		/// <summary>
		/// A multiple-selection request kept while none of its records had a container yet;
		/// ItemContainerGeneratorOnStatusChanged replays it.
		/// </summary>
		private SystemselectionScreenViewModel.MultipleSelectionEventArgs _mArgs;
		/// <summary>
		/// With _lastDirection, decides whether a header click starts ascending or flips the
		/// current direction.
		/// </summary>
		private GridViewColumnHeader _lastHeaderClicked;
		private ListSortDirection _lastDirection;
		private ListView _lb;
		/// <summary>
		/// Property name of the active sort, reused whenever a selection re-applies the sort.
		/// </summary>
		private string _lastSortedBy = "Name";
		/// <summary>
		/// Built lazily once per process from configuration and then reused by every window.
		/// </summary>
		private static List<string> _systemSelectorTableColumnNames;
		private string _filter;
		private List<GridViewColumnHeader> _columnHeaders = new List<GridViewColumnHeader>();
		/// <summary>
		/// Incremented by each of the five layout Loaded handlers; RestoreView acts only when it
		/// equals exactly 5.
		/// </summary>
		private int loadedCount;
		private GridLength _layoutCol1RootWidth;
		private GridLength _layoutCol2RootWidth;
		/// <summary>
		/// Last non-null selection, restored when the tree view is toggled.
		/// </summary>
		private object _lastSelectedItem;
		private StackPanel _buttonsRow;
		private Grid _viewButtonsRow;
		private Button _newShortCut;
		private Grid _layoutRoot;
		/// <summary>
		/// Replaced by the XAML minimum width of the first layout column when the layout root
		/// loads.
		/// </summary>
		private double _layoutCol1RootMinWidth = 80;
		private Grid _connectionListView;
		private ScrollViewer _treeViewScrollViewer;


		private SystemSelectionScreen(bool reconnectNeeded) : base()
		{
			_reconnectNeeded = reconnectNeeded;

			InitializeComponent();

            // Made the window content so that the XAML templates and the width and sort bindings
            // resolve against it.
            SystemselectionScreenViewModel newViewModel = new SystemselectionScreenViewModel(reconnectNeeded); 
            _content.Content = newViewModel;

            _viewModel = newViewModel;

            // Paired with DeactivateCommands in OnClosing.
            newViewModel.ActivateCommands();

			newViewModel.DemandSelection += OnViewmodelDemandSelection;
            newViewModel.DemandSelections += OnViewmodelDemandSelections;


			// Grows the window by 26 for each record beyond 10, capped at 8 rows: 15 records add
			// min(8, 5) * 26 = 130, and 30 records add min(8, 20) * 26 = 208. This runs before the
			// stored window state is restored.
			if(newViewModel.ConnectionRecords.Count > 10)
			{
				int soll = Math.Min(8, newViewModel.ConnectionRecords.Count - 10) * 26;
				this.Height += soll;
			}
			this.RestoreWindowState("SystemSelectionScreen");

			// Escape goes through the same handler as the window's close button.
			KeyDown += delegate(object sender, KeyEventArgs e)
				{
					if (e.Key == Key.Escape)
					{
						OnCloseClicked(this, null);
					}
				};

			// The custom close button runs OnClosing directly, so settings are persisted and the
			// view model is released there.
			WinCloseClicked += new EventHandler(SystemSelectionScreen_WinCloseClicked);
			CanvasWindow.SetContentLoadingFinished(this, true);
            TxtWindowClose = Translation.Get(NwbcTextID.SH_WINDOW_CLOSE);
			
			// Retranslation updates the title, the close text and the view model texts; the
			// handler is removed on Closing so that later refills no longer reach this window.
			Translation.Refilled += TranslateTexts;
			this.Closing += delegate(object a,CancelEventArgs b)
			{
				Translation.Refilled -= TranslateTexts;
			};
            this.SetTitle( Translation.Get( NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_TITLE ) );
		}

        protected override void OnSourceInitialized( EventArgs e )
        {
            base.OnSourceInitialized( e );
            // Stores the native window handle as a decimal string under the SystemSelectionDialog
            // settings and persists it right away.
            App.SETTINGS.Store( "LastSystemSelectorHandle", HWND.ToInt32().ToString(), "SystemSelectionDialog" );
            App.SETTINGS.Persist();
        }


		public event PropertyChangedEventHandler PropertyChanged;

		protected void SendPropertyChanged(string propName)
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(propName));
			}
		}

		private void TranslateTexts()
		{
			using (new Footprint())
			{
				// Runs the text updates on the UI thread, whichever thread raised Refilled.
				UI.Thread.RunOrBeginRun(delegate
				{
					this.SetTitle(Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_TITLE));
					this.TxtWindowClose = Translation.Get(NwbcTextID.SH_WINDOW_CLOSE);
					this._viewModel.TranslateTexts();
				});
			}
		}

		public string TxtWindowClose
		{
			get { return _txtWindowClose; }
			// Raises PropertyChanged so that bindings to the close text pick up a new translation.
			set { _txtWindowClose = value; this.SendPropertyChanged("TxtWindowClose"); }
		}

		public object ViewModel
		{
			get { return (_content).Content; }
		}

		private void SystemSelectionScreen_WinCloseClicked(object sender, EventArgs e)
		{
			this.OnClosing(new CancelEventArgs());
		}

        protected override void OnClosed( EventArgs e )
        {
            // Lets the next GetSystemSelector call build a fresh window instead of returning this
            // closed one.
            INTANCE = null;
            base.OnClosed( e );
        }


		/// <summary>
		/// Picks one row to select in a fixed order: a record whose Name equals that of
		/// alreadySelectedItem, else the first record with IsActiveConnection, else the first item.
		/// For example, with a previous selection named "A" and no row named "A", the first active
		/// connection wins. Nothing happens until the containers are generated.
		/// </summary>
		private void SelectConnectionRecord(ListBox lb, object alreadySelectedItem)
		{
			if (lb.ItemContainerGenerator.Status == GeneratorStatus.ContainersGenerated)
			{
				bool foundOne = false;
		        object newSelectedItem = null;
                if (alreadySelectedItem != null)
                {
                    foreach (object listBoxItem in lb.Items)
                    {
                        if (listBoxItem != null && ((listBoxItem) is ConnectionRecord) &&
                            ((alreadySelectedItem as ConnectionRecord).Name.Equals((listBoxItem as ConnectionRecord).Name)))
                        {
                            newSelectedItem = listBoxItem;
                            break;
                        }
                    }
                }

		        if (newSelectedItem == null)
		        {
                    foreach (object listBoxItem in lb.Items)
                    {
                        if (listBoxItem != null && ((listBoxItem) is ConnectionRecord) &&
                            ((listBoxItem as ConnectionRecord).IsActiveConnection))
                        {
                            newSelectedItem = listBoxItem;
                            break;
                        }
                    }
		        }

		        if (newSelectedItem != null)
				{
					// One-shot handler: it swallows the next keyboard-focus preview on the list,
					// so setting SelectedItem does not move focus into a row, and then removes
					// itself.
					lb.PreviewGotKeyboardFocus += Lb_PreviewGotKeyboardFocus;

                    lb.SelectedItem = newSelectedItem;
		            _lastSelectedItem = newSelectedItem;

					// FocusHandling: Don't use the built in Selected-Focus-Mechanism: it will create difficulties navigating
					// With TABKEY
					UI.Thread.BeginRun(delegate
					{
						if (lb.SelectedItem != null)
						{
							var vo = lb.ItemContainerGenerator.ContainerFromIndex(lb.SelectedIndex) as FrameworkElement;
							lb.ScrollIntoView(lb.SelectedItem);
						}
					}, 20, "Delay set Focus on selected Item");

					foundOne = true;
				}

				if (!foundOne)
				{
					if (lb.Items.Count > 0)
					{
						lb.PreviewGotKeyboardFocus += Lb_PreviewGotKeyboardFocus;

						lb.SelectedItem = lb.Items[0];
						UI.Thread.BeginRun(delegate
						{
							var vo = lb.ItemContainerGenerator.ContainerFromIndex(0) as FrameworkElement;
							lb.ScrollIntoView(lb.SelectedItem);
						}, 20, "Delay set Focus on selected Item");
					}
				}
			}
		}


		private void Lb_PreviewGotKeyboardFocus( object sender, KeyboardFocusChangedEventArgs e )
		{
			// Marking the preview handled cancels the focus move, and unsubscribing limits the
			// effect to a single focus change.
			var lb = sender as ListBox;
			if (lb != null)
			{
				lb.PreviewGotKeyboardFocus -= Lb_PreviewGotKeyboardFocus;
			}
			e.Handled = true;
		}


		/// <summary>
		/// Selects every record whose Id appears in args.Selections, comparing each item against
		/// each Id. Rows are selected through their containers, so a match without a container is
		/// not selected here.
		/// </summary>
		private void SelectConnections(SystemselectionScreenViewModel.MultipleSelectionEventArgs args)
		{
			if (_lb.ItemContainerGenerator.Status == GeneratorStatus.ContainersGenerated)
			{
				// Removed first so a replay does not stack a second subscription when it
				// re-registers below.
				_lb.ItemContainerGenerator.StatusChanged -= ItemContainerGeneratorOnStatusChanged;
				if (args == null)
				{
					SelectConnectionRecord(_lb, null);
					return;
				}

				bool foundOne = false;
				foreach (var listBoxItem in _lb.Items)
				{
					foreach (string selection in args.Selections)
					{
						if (listBoxItem != null && (((listBoxItem) is ConnectionRecord) &&
							((listBoxItem as ConnectionRecord).Id.Equals(selection))))
						{
							var lvi = _lb.ItemContainerGenerator.ContainerFromItem(listBoxItem) as ListBoxItem;
							if (lvi != null)
							{
								foundOne = true;
								lvi.IsSelected = true;
							}
							_lb.ScrollIntoView(listBoxItem);
							_lastSelectedItem = listBoxItem;
						}
					}
				}

				// Covers both cases where no match had a container and where no Id matched at all:
				// the request is kept in _mArgs and retried on the next generator status change.
				if (!foundOne)
				{
					_lb.ItemContainerGenerator.StatusChanged += ItemContainerGeneratorOnStatusChanged;
					_mArgs = args;
					return;
				}

				UI.Thread.BeginRun(delegate
				{
					_lb.ScrollIntoView(_lastSelectedItem);
				}, 20, "Delay scroll ");

               // The request is done, so any pending replay is dropped.
               _mArgs  = null;
				if (args.Focus)
				{
					// Focus goes to the last matched record, the same one scrolled into view
					// above.
					var vo = _lb.ItemContainerGenerator.ContainerFromItem(_lastSelectedItem) as FrameworkElement;
					NWBCFocusManager.KeyboardFocus(vo);
				}
                // Re-applies the current sort with the direction stored in the view model.
                Sort(_lastSortedBy, _viewModel.SortDirection, _lb);
			}
		}

		private void ItemContainerGeneratorOnStatusChanged(object sender, EventArgs eventArgs)
		{
			SelectConnections(_mArgs);
		}

		private void OnViewmodelDemandSelections(SystemselectionScreenViewModel.MultipleSelectionEventArgs args)
		{
			if (_lb != null)
			{
				// Deferred so the list can update before matching; requests that arrive before the
				// list has loaded are dropped.
				UI.Thread.BeginRun(delegate
				{
					this.SelectConnections(args);
				}, 20, "Delay set Focus on selected Item");
			}
		}

		/// <summary>
		/// Single-selection counterpart of SelectConnections. It has no replay, so a request made
		/// before containers exist is ignored. The loop does not stop at a match, so with duplicate
		/// Ids the last match stays selected.
		/// </summary>
		private void OnViewmodelDemandSelection(SystemselectionScreenViewModel.SelectionEventArgs args)
		{
			if (_lb != null)
			{
				if (_lb.ItemContainerGenerator.Status == GeneratorStatus.ContainersGenerated)
				{
					if (args == null)
					{
						SelectConnectionRecord(_lb, null);
						return;
					}

					foreach (var listBoxItem in _lb.Items)
					{
						if (listBoxItem != null && (((listBoxItem) is ConnectionRecord) &&
							((listBoxItem as ConnectionRecord).Id.Equals(args.Selection))))
						{
							_lb.PreviewGotKeyboardFocus += Lb_PreviewGotKeyboardFocus;

							_lb.SelectedItem = listBoxItem;
                            _lastSelectedItem = listBoxItem;
							// FocusHandling: Don't use the built in Selected-Focus-Mechanism: it will create difficulties navigating
							// With TABKEY
							if (args.Focus)
							{
								// Focus and re-sort happen only when the request asks for focus,
								// deferred so the selected container exists.
								UI.Thread.BeginRun(delegate
								{
									var vo = _lb.ItemContainerGenerator.ContainerFromIndex(_lb.SelectedIndex) as FrameworkElement;

								    NWBCFocusManager.KeyboardFocus(vo);
								    this.Sort(_lastSortedBy, _viewModel.SortDirection, _lb);
								}, 20, "Delay set Focus on selected Item");
							}
						}
					}
				}
			}
		}

		public override Grid CanvasGrid
		{
			get { return _canvas; }
		}

        public override void SetTitle(String title)
        {
            using (new Footprint(null, "title=", title))
            {
                // A null title becomes empty, and the trimmed text is set on both the title label
                // and the Window title.
                if (title == null)
                {
                    title = "";
                }
                title = title.Trim();
                _title.Content = title;
                base.Title = title;
            }
        }

		/// <summary>
		/// Buttons supplied by the base class are not placed anywhere in this window.
		/// </summary>
		protected override void ClearButtons()
		{
		}

		protected override void AddButton(Button button)
		{
		}

		public override ICanvasContainer CanvasContainer
		{
			// This window exposes no canvas container.
			get { return null; }
		}

		internal override Grid _documentRoot
		{
			get { return DocumentRoot; }
		}

        /// <summary>
        /// Return or Space on a focused header sorts exactly as a mouse click does.
        /// </summary>
        private void GridViewColumnHeaderKeyDownHandler(object sender, KeyEventArgs e)
		{
            if ((e.Key == Key.Return) || (e.Key == Key.Space))
            {
                GridViewColumnHeader clickedHeader = e.OriginalSource as GridViewColumnHeader;

                this.SortOnHeaderClickOrKeyDownEvent(clickedHeader, sender as ListView);
            }
		}

        /// <summary>
        /// Works out the direction: a header different from the last one starts ascending, and the
        /// same header flips. For example, clicking SID once sorts ascending, again descending,
        /// again ascending. The header's position in the GridView picks the sort property, falling
        /// back to the property at position 0. The sort arrow then moves from the previous header
        /// to this one.
        /// </summary>
        private void SortOnHeaderClickOrKeyDownEvent(GridViewColumnHeader header, ListView lv)
	    {
            if (header != null && header.Role != GridViewColumnHeaderRole.Padding)
            {
                ListSortDirection direction;
                if (header != _lastHeaderClicked)
                {
                    direction = ListSortDirection.Ascending;
                }
                else if (_lastDirection == ListSortDirection.Ascending)
                {
                    direction = ListSortDirection.Descending;
                }
                else
                {
                    direction = ListSortDirection.Ascending;
                }

                var headerStr = header.Column.Header as string;

                if (lv != null)
                {
                    var gView = lv.View as GridView;
                    if (gView != null)
                    {
                        var indexOfColumn = gView.Columns.IndexOf(header.Column);
                        if (_sortColumnIndexToSortedBy.ContainsKey(indexOfColumn))
                        {
                            Sort(_sortColumnIndexToSortedBy[indexOfColumn], direction, lv);
                        }
                        else
                        {
                            Sort(_sortColumnIndexToSortedBy[0], direction, lv);
                        }
                    }
                }

                if (direction == ListSortDirection.Ascending)
                {
                    GridViewColumnHelper.SetColumSortDirection(header, SortDirection.Ascending);


                }
                else
                {
                    GridViewColumnHelper.SetColumSortDirection(header, SortDirection.Descending);
                }

                // Only the previously clicked header is reset, so at most one header shows a sort
                // arrow after a click.
                if (_lastHeaderClicked != null && _lastHeaderClicked != header)
                {
                    GridViewColumnHelper.SetColumSortDirection(_lastHeaderClicked, SortDirection.Unsorted);
                }

                _lastHeaderClicked = header;
                _lastDirection = direction;

            }
        }

		private void GridViewColumnHeaderClickedHandler(object sender, RoutedEventArgs e)
		{
            GridViewColumnHeader clickedHeader = e.OriginalSource as GridViewColumnHeader;

		    this.SortOnHeaderClickOrKeyDownEvent(clickedHeader, sender as ListView);
        }

		/// <summary>
		/// Replaces any sort with a single SortDescription on the default collection view, which
		/// also holds the filter. Refresh re-applies both.
		/// </summary>
		private void Sort(string sortBy, ListSortDirection direction, ListView lv)
		{
			ICollectionView dataView =
			  CollectionViewSource.GetDefaultView(lv.ItemsSource);

			dataView.SortDescriptions.Clear();
			SortDescription sd = new SortDescription(sortBy, direction);
			dataView.SortDescriptions.Add(sd);
			dataView.Refresh();
			_lastSortedBy = sortBy;
            // Direction and property are written back to the view model, and header loading reads
            // them from there to restore the sort.
            var viewModel = _content.Content as SystemselectionScreenViewModel;
		    viewModel.SortDirection = direction;
			viewModel.SortedBy = sortBy;
			_lb.ScrollIntoView(_lb.SelectedItem);

		}

		/// <summary>
		/// Keeps configured names that are among the five known columns, in configured order, and
		/// logs and skips unknown names and repeats. For example, "SID", "Name", "SID", "Foo"
		/// yields SID, Name with two logged errors. If nothing valid remains, all five columns are
		/// shown in their default order.
		/// </summary>
		internal static List<string> SystemSelectorTableColumnNames
		{
			get 
			{
				if (_systemSelectorTableColumnNames == null)
				{
					var validColumnNames = new List<string>();
					validColumnNames.Add("Name");
					validColumnNames.Add("Description");
					validColumnNames.Add("Server");
					validColumnNames.Add("SID");
					validColumnNames.Add("Comment");

					string[] configuredColumnNames = (string[])NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgEnums.SYSTEM_SELECTOR_TABLE_COLUMN_NAMES, false);
					_systemSelectorTableColumnNames = new List<string>();
					foreach (string columnName in configuredColumnNames)
					{
						if (validColumnNames.Contains(columnName))
						{
							lock (_systemSelectorTableColumnNames)
							{
								if (!_systemSelectorTableColumnNames.Contains(columnName))
								{
									_systemSelectorTableColumnNames.Add(columnName);
								} 
								else
								{
									Log.Error("Skipping duplicate system selector column '" + columnName + "'.");
								}
							}
						}
						else
						{
							Log.Error("Unknown system selector column '" + columnName + "'. Skipping column.");
						}
					}

					if(_systemSelectorTableColumnNames.Count == 0)
					{
						Log.Error("No valid system selector columns configured. Showing default columns.");
						_systemSelectorTableColumnNames.AddRange(validColumnNames);
					}
				}
				return _systemSelectorTableColumnNames; 
			}
		}

		private void SortColumns(GridView gview)
		{
			// Backup the columns
			GridViewColumn nameCol = gview.Columns[0];
            GridViewColumn descCol = gview.Columns[1];
            GridViewColumn srvCol = gview.Columns[2];
            GridViewColumn sidCol = gview.Columns[3];
            GridViewColumn commentCol = gview.Columns[4];

            gview.Columns.Clear();
			this._sortByToColumnIndex.Clear();
			this._sortColumnIndexToSortedBy.Clear();

			bool fillLastColumn = false;
			// Rebuilds the columns in configured order, records each position in both maps and
			// tells the view model where each column sits. For example, SID, Name puts SID at 0
			// and Name at 1, so SidIndex becomes 0 and NameIndex becomes 1.
			for (int i = 0; i < SystemSelectorTableColumnNames.Count; i++)
			{
				GridViewColumn column = null;
				int viewModelColumnIndex = -1;
				this._sortByToColumnIndex.Add(SystemSelectorTableColumnNames[i], i);
				this._sortColumnIndexToSortedBy.Add(i, SystemSelectorTableColumnNames[i]);
                switch(SystemSelectorTableColumnNames[i])
				{
                    case "Name":
						{
							column = nameCol;
							_viewModel.NameIndex = i;
                            viewModelColumnIndex = (int) SystemselectionScreenViewModel.ViewModelColumns.Name;
							break;
						}
                    case "Description":
						{
							column = descCol;
							_viewModel.DescriptionIndex = i;
                            viewModelColumnIndex = (int)SystemselectionScreenViewModel.ViewModelColumns.Description;
                            break;
						}
                    case "Server":
						{
							column = srvCol;
							_viewModel.ServerIndex = i;
                            viewModelColumnIndex = (int)SystemselectionScreenViewModel.ViewModelColumns.ServerName;
                            break;
						}
                    case "SID":
						{
							column = sidCol;
							_viewModel.SidIndex = i;
                            viewModelColumnIndex = (int)SystemselectionScreenViewModel.ViewModelColumns.Sid;
                            break;
						}
                    case "Comment":
						{
							column = commentCol;
							// Comment has no view model column index, so its width is never bound
							// below.
							_viewModel.CommentIndex = i;
							break;
						}
				}

				gview.Columns.Add(column);
                if (!RangeColumn.GetIsFillColumn(column))
                {
                    // The first column gets 20 extra minimum width, unless it is a fill column.
                    if (i == 0)
                    {
                        RangeColumn.SetMinWidth(column, RangeColumn.GetMinWidth(column) + 20);
                    }


                    if (viewModelColumnIndex >= 0)
                    {
                        // Width is bound two-way to the view model property "Column<n>Width",
                        // where n is the ViewModelColumns value, not the display position. For
                        // example, Sid binds to Column<(int)Sid>Width wherever SID appears.
                        var binding = new Binding("Column" + (viewModelColumnIndex) + "Width");
                        binding.Mode = BindingMode.TwoWay;
                        binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                        binding.Source = this._content.Content;
                        BindingOperations.SetBinding(column, GridViewColumn.WidthProperty, binding);

                        //columns which are no fillcolumns must not be smaller than the mincolumnwidth
                        if (column.Width < RangeColumn.GetMinWidth(column))
                        {
                            column.Width = RangeColumn.GetMinWidth(column);
                        }
                    }
                }
                else
                {
                    fillLastColumn = true;
                }
			}

            

            // When no configured column is a fill column, the last one is made to fill the
            // remaining width.
            if (!fillLastColumn)
            {
                RangeColumn.SetIsFillColumn(gview.Columns.Last(), true);
			}


            
		}

		private void ConnectionList_OnLoaded(object sender, RoutedEventArgs e)
		{
			var lb = sender as ListView;
			// _lb is set before anything else because the selection, filter and header handlers
			// all depend on it.
			_lb = lb;
			SelectConnectionRecord(lb, null);
			ListView view = sender as ListView;
			GridView gview = view.View as GridView;

			// Columns are rebuilt after the default selection and before the filter is installed.
			this.SortColumns(gview);

			ICollectionView dataView = CollectionViewSource.GetDefaultView(view.ItemsSource);
			 
			dataView.Filter = new Predicate<object> (Filter);
			if (_lb != null)
			{
				// Only non-null selections are remembered, so clearing the selection keeps the
				// previous record.
				_lb.SelectionChanged += (a,b) => 
					{
					    if (_lb.SelectedItem != null)
					    {
                            // Don't use null or you are not able to sync the Commands with ConnectionParameterDialog Commands
					        _lastSelectedItem = _lb.SelectedItem;
					    }
					};
			}
		}

		private void _tbFilter_TextChanged(object sender, TextChangedEventArgs e)
		{
			_filter = (sender as TextBox).Text;
			if (_lb != null)
			{
				// Refresh runs Filter again on every item against the new text.
				CollectionViewSource.GetDefaultView(_lb.ItemsSource).Refresh();
			}
		}

		private bool Filter(object item)
		{
			ConnectionRecord conRec = item as ConnectionRecord;
			// A null or empty filter passes every row; otherwise ConnectionRecord.Contains
			// decides.
			return _filter == null || _filter.Length <= 0 || conRec.Contains(_filter);
		}


		/// <summary>
		/// Pressing on a row that is already part of a multi-selection is marked handled, so the
		/// press does not collapse the selection. The release handler then decides.
		/// </summary>
		private void Preview_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
		{
			var lvi = sender as ListViewItem;
			if (lvi.IsSelected)
			{
				if (_lb.SelectedItems.Count > 1)
				{
					e.Handled = true;
				}

				lvi.PreviewMouseLeftButtonUp += lv_PreviewMouseLeftButtonUp;
			}
		}

		/// <summary>
		/// On release over a still-selected row, every other selected row is deselected, leaving
		/// only this one. Selected items that have no container are removed from SelectedItems
		/// directly.
		/// </summary>
		private void lv_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
		{
			var lvi = sender as ListViewItem;
			lvi.PreviewMouseLeftButtonUp -= lv_PreviewMouseLeftButtonUp;
			if (lvi.IsSelected)
			{
				// Iterates over a copy because deselecting changes SelectedItems during the loop.
				var items = new List<object>(_lb.SelectedItems.Cast<object>());
				foreach (var item in items)
				{
					var lvii = _lb.ItemContainerGenerator.ContainerFromItem(item) as ListBoxItem;
					if (lvii == null)
					{
						_lb.SelectedItems.Remove(item);
					}
					else if (lvii != lvi)
					{
						lvii.IsSelected = false;
					}
				}
				
			}
		}

		private void ListViewItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			var lvi = sender as ListViewItem;
			this.Logon(lvi);
		}

		/// <summary>
		/// With an active primary federated connection, a new process of the main assembly is
		/// started with "/connectionid=&lt;Id&gt;" instead of logging on in this process. Otherwise
		/// the view model's LogOn runs on a deferred UI-thread call with the stored reconnect flag.
		/// </summary>
		private void Logon(ListViewItem lv)
		{
			if (lv != null && _content != null && _content.Content is SystemselectionScreenViewModel)
			{
                if (FederatedRuntime.INSTANCE.ActivePrimaryConnection != null )
                {
                    // falls myCONNECTIONS  Active ist wird ein SAP-Logon gestartet
                    Module mainModule = SystemUtil.GetMainAssembly().ManifestModule;
                    string fqn = mainModule.FullyQualifiedName;
                    string cid = ((ConnectionRecord) lv.Content).Id;
                    SystemUtil.StartProcessWithoutExceptions(fqn, "/connectionid=" + cid);
                } else
                {
                    UI.Thread.BeginRun( delegate
                    {
					    (this._content.Content as SystemselectionScreenViewModel).LogOn(lv.Content as ConnectionRecord, this._reconnectNeeded, false);
                    }, 10, "Delay set Focus on selected Item");
                }
			}
		}

		private void ListViewItem_KeyDown(object sender, KeyEventArgs e)
		{
			if (e.Key == Key.Space)
			{
				var lvi = sender as ListViewItem;
				Logon(lvi);
			}
		}


		 

		/// <summary>
		/// Order matters: settings and column widths are persisted while the view model is still
		/// attached, and the landscape is saved only if the view model reports changes. Records are
		/// released before the content is cleared and the base close runs.
		/// </summary>
		protected override void OnClosing(CancelEventArgs e)
		{
			// Seitenverhaeltnisse fuer Fenster speichern:
			if (this.PersistenceIdentifier != null)
			{
				App.SETTINGS.StoreWindowSettings(this, this.PersistenceIdentifier);
				App.SETTINGS.Persist();
			}

			var vieworg = this._content.Content as SystemselectionScreenViewModel;
			if (vieworg != null)
			{
                vieworg.DeactivateCommands();
                vieworg.DemandSelection -= OnViewmodelDemandSelection;
				vieworg.PersistColumnWidths();
                vieworg.PersistSortCriteria();
				if (vieworg.IsDirty)
				{
					((LandscapeAccessor)Landscape.Instance).Save();
				}
				vieworg.ReleaseRecords();
			}
			this._content.Content = null;

			base.OnClosing(e);
		}

		/// <summary>
		/// Returns null when maximized. Otherwise it unions a rectangle with radius 2 on all
		/// corners and a plain rectangle starting 5 device pixels down. For a 400 by 300 window
		/// that rectangle is 0,5 to 400,300, so only the top corners stay rounded.
		/// </summary>
		internal override System.Windows.Media.Geometry GetWindowRegionsGeometry()
		{
			if (this.WindowState == WindowState.Maximized)
				return null;
			var size = Native.GetWindowRect(_hwndSource.Handle);
			RectangleGeometry shellRect = new RectangleGeometry();
			shellRect.Rect = new Rect(0, 0, size.Width, size.Height);
			shellRect.RadiusX = UiUtil.ToDevicePixels(2);
			shellRect.RadiusY = UiUtil.ToDevicePixels(2);

			RectangleGeometry rectAdjustment = new RectangleGeometry();
            rectAdjustment.Rect = new Rect(0, UiUtil.ToDevicePixels(5), size.Width, (size.Height - UiUtil.ToDevicePixels(5)));
			return new CombinedGeometry(System.Windows.Media.GeometryCombineMode.Union,
                shellRect, rectAdjustment);
		}

		/// <summary>
		/// Builds the same shape as GetWindowRegionsGeometry with native regions when not
		/// maximized. Only the adjustment region is deleted here; the combined regionMain is handed
		/// to the window.
		/// </summary>
		internal override void SetWindowRegions(HwndSource hwndSource, int width, int height, bool maximized)
		{
			using (new Footprint())
			{
				if (maximized)
				{
					base.SetWindowRegions(hwndSource, width, height, true);
					return;
				}
				IntPtr regionMain = Native.CreateRoundedRectangleRegion( 0, 0, width, height, UiUtil.ToDevicePixels(2), UiUtil.ToDevicePixels(2) );
                IntPtr regionAdjustment = Native.CreateRectangleRegion(0, UiUtil.ToDevicePixels(5), width, height); 

				Native.CombineRegion(regionMain, regionAdjustment, regionMain, Native.RGN.OR);
				Native.DeleteObject(regionAdjustment);
				Native.SetWindowRegion(hwndSource.Handle, regionMain, 1);
			}
		}

		
		/// <summary>
		/// When keyboard input moves focus into the list from outside and focus would not land on
		/// the selected row's container, the move is cancelled and focus goes to that row instead.
		/// Nothing happens while no row is selected.
		/// </summary>
		private void OnLvPreviewGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
		{
			var lv = sender as ListView;
			if (_lb.SelectedIndex < 0)
			{
				return;
			}
			var vo = _lb.ItemContainerGenerator.ContainerFromIndex(_lb.SelectedIndex) as FrameworkElement;

			// FocusHandling: Don't use the built in Selected-Focus-Mechanism: it will create difficulties navigating
			// With TABKEY
			// Workaround: Only set the Focus with Up and Down
			if (e.NewFocus != vo && vo != null && !lv.IsKeyboardFocusWithin && InputManager.Current.MostRecentInputDevice is KeyboardDevice)
			{
                e.Handled = true;
                if (vo != null)
                {
                    NWBCFocusManager.KeyboardFocus(vo);
                }
			}
		}

        /// <summary>
        /// Collects the loaded headers that belong to current GridView columns, replacing an
        /// earlier header that has the same Content.
        /// </summary>
        private void GridViewColumnHeader_OnLoaded(object sender, RoutedEventArgs e)
        {
            var gView = _lb.View as GridView;
            if (!_columnHeaders.Contains(sender as GridViewColumnHeader) && gView.Columns.Contains((sender as GridViewColumnHeader).Column))
            {
                GridViewColumnHeader oldColumnHeader = null;
                foreach (GridViewColumnHeader header in _columnHeaders)
                {
                    if (header.Content == (sender as GridViewColumnHeader).Content)
                    {
                        oldColumnHeader = header;
                    }
                }
                if (oldColumnHeader != null)
                {
                    _columnHeaders.Remove(oldColumnHeader);
                }
                _columnHeaders.Add(sender as GridViewColumnHeader);
            }

            // Once one header per configured column has loaded, each header's tab index is set to
            // its column position. The stored sort from the view model is then applied to its
            // column, or to column 0 when the stored name is not configured, and recorded so the
            // next click on that header flips the direction.
            if (_columnHeaders.Count == _sortByToColumnIndex.Count )
            {
                var viewModel = _content.Content as SystemselectionScreenViewModel;
                var sortedBy = viewModel.SortedBy;
                var direction = viewModel.SortDirection;

                int columnIndex = _sortByToColumnIndex.ContainsKey(sortedBy) ? _sortByToColumnIndex[sortedBy] : 0;

                foreach (GridViewColumnHeader header in _columnHeaders)
                {
                    header.TabIndex = gView.Columns.IndexOf(header.Column);

                    if (gView.Columns.IndexOf(header.Column) == columnIndex)
                    {
                        this.Sort(sortedBy, direction, _lb);

                        if (direction == ListSortDirection.Ascending)
                        {
                            GridViewColumnHelper.SetColumSortDirection(header, SortDirection.Ascending);
                        }
                        else
                        {
                            GridViewColumnHelper.SetColumSortDirection(header, SortDirection.Descending);
                        }

                        _lastDirection = direction;
                        _lastHeaderClicked = header;
                        _lastSortedBy = sortedBy;
                    }
                }
            }
        }

	    private void _workspaceTreeViewOnLoaded(object sender, RoutedEventArgs e)
	    {
	    }

	    /// <summary>
	    /// Choosing a folder, by mouse or keys, runs its LoadConnectionsCommand on its tree item,
	    /// which holds the command's binding. A subfolder's Selected also bubbles through its
	    /// parent items; they skip it.
	    /// </summary>
	    private void WorkspaceTreeViewItem_OnSelected(object sender, RoutedEventArgs e)
	    {
	        var item = sender as TreeViewItem;
	        var folder = item.DataContext as WorkSpaceTreeViewItemViewModel;
	        if (e.OriginalSource == item && folder != null)
	        {
	            ((RoutedCommand)folder.LoadConnectionsCommand.Command).Execute(null, item);
	        }
	    }

	    /// <summary>
	    /// Hides the tree: the connection list moves to column 0 and spans three columns, and the
	    /// last selection is restored. This does nothing until the button rows and layout root are
	    /// captured. RestoreView calls it with null arguments, which skips the focus step.
	    /// </summary>
	    private void _btnShowTreeView_OnUnchecked(object sender, RoutedEventArgs e)
	    {
			if (_viewButtonsRow != null && _buttonsRow != null && _layoutRoot != null)
			{

				if (_connectionListView != null)
				{
					Grid.SetColumn(_connectionListView, 0);
					Grid.SetColumnSpan(_connectionListView, 3);
				}

                if (_treeViewScrollViewer != null)
				{
					_treeViewScrollViewer.Visibility = Visibility.Hidden;
				}

                if (_lb != null)
                {
                     this.SelectConnectionRecord(_lb, _lastSelectedItem);
                }

                if(e != null && e.OriginalSource != null)
                {
                    var vo = e.OriginalSource as ToolBarToggleRadioButton;
                    // Focus returns to the toggle button after the layout change, on a deferred
                    // UI-thread call.
                    UI.Thread.BeginRun(delegate
                    {
                        if (vo != null)
                        {
                            NWBCFocusManager.KeyboardFocus(vo);
                        }
                    }, 20, "Delay set Focus on view button");
                }
			}
	    }

	    /// <summary>
	    /// Shows the tree again: the list goes back to column 2 and the tree scroll viewer becomes
	    /// visible before the selection is restored.
	    /// </summary>
	    private void _btnShowTreeView_OnChecked(object sender, RoutedEventArgs e)
	    {
            if (_viewButtonsRow != null && _buttonsRow != null && _layoutRoot != null)
            {

                if (_connectionListView != null)
				{
					Grid.SetColumn(_connectionListView, 2);
				}

				if (_treeViewScrollViewer != null)
				{
					_treeViewScrollViewer.Visibility = Visibility.Visible;
				}

                this.SelectConnectionRecord(_lb, _lastSelectedItem);


                if (e != null && e.OriginalSource != null)
                {
                    var vo = e.OriginalSource as ToolBarToggleRadioButton;
                    UI.Thread.BeginRun(delegate
                    {
                        if (vo != null)
                        {
                            NWBCFocusManager.KeyboardFocus(vo);
                        }
                    }, 20, "Delay set Focus on view button");
                }
            }

	    }





        private void _buttonsRow_OnLoaded(object sender, RoutedEventArgs e)
        {
            _buttonsRow = sender as StackPanel;
            loadedCount++;
            RestoreView();
        }


        private void _viewButtonsRow_OnLoaded(object sender, RoutedEventArgs e)
        {
            
			_viewButtonsRow = sender as Grid;
			loadedCount++;
			RestoreView();
        }


        private void _btnNewShortCut_OnLoaded(object sender, RoutedEventArgs e)
        {
            _newShortCut = sender as Button;
        }

        private void _layoutRoot_OnLoaded( object sender, RoutedEventArgs e )
        {
			_layoutRoot = sender as Grid;
			// The first and second column widths are captured here, before RestoreView binds the
			// first column's width.
			_layoutCol1RootMinWidth = _layoutRoot.ColumnDefinitions[0].MinWidth;
			_layoutCol1RootWidth = _layoutRoot.ColumnDefinitions[0].Width;
			_layoutCol2RootWidth = _layoutRoot.ColumnDefinitions[1].Width;
            loadedCount++;
            RestoreView();
        }

        /// <summary>
        /// Runs its body only on the fifth Loaded event. It binds the first layout column two-way
        /// to the view model's LayoutGridColumn1, then collapses the tree when TreeViewChecked is
        /// null or false.
        /// </summary>
        private void RestoreView()
        {
            if (loadedCount == 5)
            {
                var firstColumn = _layoutRoot.ColumnDefinitions[0];
                var binding = new Binding("LayoutGridColumn1");
                binding.Mode = BindingMode.TwoWay;
                binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                binding.Source = this._content.Content as SystemselectionScreenViewModel;
                BindingOperations.SetBinding(firstColumn, ColumnDefinition.WidthProperty, binding);

                if (!_viewModel.TreeViewChecked.HasValue || !_viewModel.TreeViewChecked.Value)
                {
                    _btnShowTreeView_OnUnchecked(null, null);
                }

            }
        }

		private void ConnectionListView_OnLoaded(object sender, RoutedEventArgs e)
		{
			_connectionListView = sender as Grid;
			loadedCount++;
			RestoreView();
		}

		private void _treeViewScrollViewer_OnLoaded(object sender, RoutedEventArgs e)
		{
			_treeViewScrollViewer = sender as ScrollViewer;
			loadedCount++;
			RestoreView();
		}
	}
}
