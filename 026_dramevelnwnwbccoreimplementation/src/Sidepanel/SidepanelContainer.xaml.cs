/*
 * Hosts the side panel of a canvas window. It binds a SidePanelViewModel as content, keeps a
 * selection combo box and a stacked items control in step with the view model's current panel, and
 * loads each chosen panel into its own PanelCanvasContainer by navigating it to the panel's node.
 * init wires up the view-model events and a SidepanelUrlListener, whose configuration changes may
 * reload, reset, collapse or close the panel; init runs again whenever the container is found
 * disposed. The combo and the items control report themselves through their Loaded handlers, and
 * InitFirstContainer runs once both exist and containers have been generated. Programmatic
 * selection is wrapped in SuspendSelection so that the selection-change handler starts no load,
 * and Dispose stops and unloads panels only when forced or when the parent window has closed.
 */
using dramevel.nw.nwbc.config;

using dramevel.nw.nwbc.config.ServiceLandscape;



using dramevel.nw.nwbc.core.implementation.canvas;




using dramevel.nw.nwbc.core.implementation.MVVM;





using dramevel.nw.nwbc.core.implementation.SettingsDialog;

using dramevel.nw.nwbc.core.implementation.ui;


using dramevel.nw.nwbc.core.implementation.ui.windows;

using dramevel.nw.nwbc.core.implementation.util;

using dramevel.nw.nwbc.model.api;

using dramevel.nw.nwbc.model.api.runtime;

using dramevel.nw.nwbc.model.api.windowexternal;

using dramevel.nw.nwbc.runtime.implementation;


using dramevel.nw.nwbc.translation;

using dramevel.nw.nwbc.uiutil.api;

using dramevel.nw.nwbc.uiutil.implementation;

using dramevel.nw.nwbc.util;

using dramevel.nw.nwbc.util.trace;

using System;

using System.Collections.Generic;

using System.Collections.ObjectModel;



using System.Linq;


using System.Runtime.CompilerServices;

using System.Threading;

using System.Windows;

using System.Windows.Automation;

using System.Windows.Controls;

using System.Windows.Controls.Primitives;

using System.Windows.Documents;

using dramevel.nw.nwbc.core.implementation.Sidepanel;

using System.Windows.Data;

using System.Windows.Input;




namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Interaction logic for SidepanelContainer.xaml
    /// </summary>
    public partial class SidepanelContainer : UserControl, ISuspendableSelection, IPanelCanvasContainerHost
	{
		/// <summary>
		/// Set by OnSidepanelCanvasItemsControlLoaded, or by the first selection change. While it
		/// is null, most methods return early or defer their work.
		/// </summary>
		internal StackedSidepanelItemsControl _canvasItemsContainer;
		/// <summary>
		/// Counter-based suspension entered and left by SuspendSelection scopes. While IsSuspended
		/// is true, OnCanvasItemsContainerSelectionChanged loads nothing.
		/// </summary>
		internal readonly SuspendableSelection _suspendableSelection = new SuspendableSelection();

		/// <summary>
		/// Created by the first init and then reused across dispose/init cycles, which reactivate
		/// it instead of replacing it.
		/// </summary>
		private SidePanelViewModel _viewModel;
		private ComboBox _selectionCombo;
		private SidepanelUrlListener _configListener;
		/// <summary>
		/// The container that the previous Load made visible. It is hidden when a different
		/// container is loaded.
		/// </summary>
		private PanelCanvasContainer _lastVisibelPanelContainer;
		private bool _isInitialized;
		/// <summary>
		/// A deferred UpdateMainCanvasRelatedData call, stored when the items control is not there
		/// yet. It runs once, after the generator has produced containers, and is then cleared.
		/// </summary>
		private Action _updateContext;
		private bool _isDisposed;
		/// <summary>
		/// Captured on Loaded. Dispose tears panels down only when this window reports IsClosed or
		/// disposal is forced; when it is null, only the force flag counts.
		/// </summary>
		private CanvasWindow _parentWindow;

		/// <summary>
		/// Constructor
		/// </summary>
		public SidepanelContainer()
		{
			InitializeComponent();
			Unloaded += SidepanelContainer_Unloaded;
			Loaded += SidepanelContainer_Loaded;
			// Running init here means the view model and listener already exist when the XAML
			// parts raise their Loaded events.
			init();
		}

		/// <summary>
		/// Remember the parent since we need it in case of disposing 
		/// this container to check whether the sidepanel container
		/// is destroyed due to the closing of a window.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		void SidepanelContainer_Loaded(object sender, RoutedEventArgs e)
		{
			// If there is no CanvasWindow ancestor, this stays null and Dispose depends on its
			// forceDispose argument alone.
			_parentWindow = UiUtil.Ancestor<CanvasWindow>(this);
		}

		/// <summary>
		///  We have to get rid of the subscription otherwise we won't be
		///  collected by the GC (and hence leaking the whole view).
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		void SidepanelContainer_Unloaded(object sender, RoutedEventArgs e)
		{
			if (_configListener != null)
			{
				_configListener.Dispose();
				_configListener = null;
			}
			Loaded -= SidepanelContainer_Loaded;

			// Passing false means panels are torn down only if the parent window has closed.
			// Otherwise the container is just unbound and marked disposed, so a later init or Load
			// rebuilds it around the same view model.
			Dispose(false);
		}
		#region properties

		/// <summary>
		/// Will return true if the container has been initialized using the init() method;
		/// </summary>
		public bool IsInitialized { get { return _isInitialized; } }

		internal SidePanelViewModel View { get { return _viewModel; } }

		#endregion


		#region event handling methods
		/// <summary>
		/// Does nothing until Dispose clears _isInitialized. When a disposed container is
		/// initialised again, the existing view model is reactivated and the combo is pointed back
		/// at the current panel inside a suspended selection, so this step starts no navigation.
		/// </summary>
		internal void init()
		{
			if (_isInitialized)
			{
				return;
			}

			// The first call creates the view model; later calls reach the else branch only after
			// a Dispose.
			if (_viewModel == null)
			{
				_viewModel = new SidePanelViewModel();
			}
			else if (IsDisposed)
            {
				//
				// We are sharing the viewmodel between border and the windows
				// but we have to reconstruct it sometime in certain situations,
				// f.i. popup window is opened and the user requests another page canvas
				// (CTRL-P) for the popup window. If this happens the canvas panel container
				// will be destroyed and we have to reconstruct it. 
				//
				_viewModel.Activate();
				 
				using (new SuspendSelection (_suspendableSelection, _viewModel))
				{

					if (IsDisposed && SelectionCombo != null)
					{
						if (_viewModel.CurrentPanel != null)
						{
							SelectionCombo.SelectedItem = _viewModel.CurrentPanel;
						}
					}
				}
			}
	

			// Dispose removes DemandReload, ConnectDisconnect, DemandCloseSidePanel and
			// CurrentPanelChanged, and DemandUiContainerInit once the window is closed. Each
			// handler is removed before it is added, so it is attached only once.
			_viewModel.DemandReload -= OnViewModelDemandDatacontextRefresh;
			_viewModel.DemandReload += OnViewModelDemandDatacontextRefresh;
			_viewModel.ConnectDisconnect -= OnViewModelPanelConnectDisconnectChanged;
			_viewModel.ConnectDisconnect += OnViewModelPanelConnectDisconnectChanged;
			_viewModel.DemandCloseSidePanel -= OnViewModelDemandCloseSidePanel;
			_viewModel.DemandCloseSidePanel += OnViewModelDemandCloseSidePanel;
			_viewModel.DemandUiContainerInit -= OnDemandUiContainerInit;
			_viewModel.DemandUiContainerInit += OnDemandUiContainerInit;
			// Binding the view model as content lets the XAML template render the combo and the
			// items control; Dispose sets it back to null.
			_content.Content = _viewModel;
			_viewModel.Panels.CurrentPanelChanged -= Panels_CurrentPanelChanged;
			_viewModel.Panels.CurrentPanelChanged += Panels_CurrentPanelChanged;

			// Unloaded disposes the listener and nulls this field, so the next init after a reload
			// installs a fresh listener.
			if (_configListener == null)
			{
				_configListener = new SidepanelUrlListener(_viewModel);
				_configListener.Install();
				// Handles changes from the settings dialog. For example, a URL change on the
				// active panel of a visible side panel arrives with NeedReload true and reloads
				// it. The same change on a non-active panel resets that panel to NONE, so its next
				// Load navigates again. If no visible panels remain, the side panel is closed.
				_configListener.PanelConfigurationChanged += delegate (object sender, EventArgs args)
				{ 
					// A disposed container is re-initialised first, so the view model is bound
					// again before its panels are checked.
					if(IsDisposed)
                    {
						init();
					}
					CanvasWindow parent = CoreUiUtil.GetParentWindow(this);
					PanelConfigurationChangedArgs inArgs = args as PanelConfigurationChangedArgs;
					SidePanelModel model = null;
					bool needReload = false;
					if (inArgs != null)
					{
						model = inArgs.Model;
						needReload = inArgs.NeedReload;
					}

					if (parent != null && parent is IContainSidePanel)
					{
						if (_viewModel.HasVisiblePanels)
						{
							// Dispose may have cleared the content, so it is rebound before the
							// panel state is acted on.
							if (_content.Content == null)
							{
								_content.Content = _viewModel;
							}

							if ((parent as IContainSidePanel).SidePanelState == SidePanelVisualState.Visible &&
								model == ActivePanel)
							{
							    // A reload happens only when the combo already shows the changed
							    // panel; otherwise the selection-change path loads it later.
							    if (SelectionCombo.SelectedItem == model && needReload)
								{ 
									// The reload goes through whichever container the parent
									// window returns for its side panel.
									SidepanelContainer sidepanelContainer = (parent as IContainSidePanel).GetSidePanelContainer();	
									if (sidepanelContainer != null)
									{
										sidepanelContainer.Load(needReload);
									}	
								}
							}
							else
							{
								// we need a load in case the current panel is not the active panel and we need to reload
								if ((parent as IContainSidePanel).SidePanelState == SidePanelVisualState.Visible &&
								model != ActivePanel &&
								needReload)
								{
									// we have to set the state to NONE so that a reload is performed, no problem here because
									// the current panel is not visible
									model.PanelState = PanelState.NONE;
								}
								else if ((parent as IContainSidePanel).SidePanelState == SidePanelVisualState.Closed)
								{
									(parent as IContainSidePanel).CollapseSidePanel();
								}
							}
						}
						else
						{
							(parent as IContainSidePanel).CloseSidePanel();
						}
					}
				};
			}

			// Both flags are reset together by Dispose. Clearing _isDisposed here stops Load and
			// the event handlers from calling init again.
			_isInitialized = true;
			_isDisposed = false;
		}

		/// <summary>
		/// Raised by the view model when the UI container is needed. It rebuilds only a disposed
		/// container that still has panels, then loads with a forced reload if the side panel is
		/// visible, or collapses it if it is closed.
		/// </summary>
		private void OnDemandUiContainerInit(object sender, EventArgs e)
		{
			if(_viewModel.HasPanels == true
				&& IsDisposed == true)
            {
				init();

				CanvasWindow parent = CoreUiUtil.GetParentWindow(this);
				if (parent != null && parent is IContainSidePanel)
				{
						if ((parent as IContainSidePanel).SidePanelState == SidePanelVisualState.Visible)
						{
							Load(true);
						}
						else if ((parent as IContainSidePanel).SidePanelState == SidePanelVisualState.Closed)
						{
							(parent as IContainSidePanel).CollapseSidePanel();
						}
				}
			}
		}

        private void OnViewModelDemandCloseSidePanel(object sender, EventArgs e)
        {
            // The visual-tree ancestor is tried first, then the parent-window helper, which covers
            // content not hosted in the window's visual tree.
            Window parent = UiUtil.VisualAncestor<CanvasWindow>(this)??CoreUiUtil.GetParentWindow(this);
            if (parent is IContainSidePanel)
            {
                IContainSidePanel node = parent as IContainSidePanel;
                // Collapsing keeps the side panel available while visible panels remain; with none
                // left it is closed entirely.
                if (_viewModel.HasVisiblePanels)
                {
                    node.CollapseSidePanel();
                }
                else
                {
                    node.CloseSidePanel();
                }
            }
        }

		/// <summary>
		/// Forwards the current panel's disconnected flag to its generated container, but only
		/// after the panel has been started.
		/// </summary>
		void OnViewModelPanelConnectDisconnectChanged(object sender, EventArgs e)
		{
			using (new Footprint())
			{
				SidePanelModel model = _viewModel.CurrentPanel;
				if (model.PanelState != PanelState.STARTED)
				{
					return;
				}
				// ContainerFromItem yields null when no container has been generated for the item,
				// so nothing is forwarded then.
				PanelCanvasContainer container = _canvasItemsContainer.ItemContainerGenerator.ContainerFromItem(model) as PanelCanvasContainer;
				if (container != null)
				{
					container.OnSidepanelConnectDisconnectChanged(model.IsDisconnected);
				}
			}

		}

		/// <summary>
		/// Uses the same lookup as the connect handler, but tolerates a null current panel, and
		/// asks the container to refresh its data context.
		/// </summary>
		void OnViewModelDemandDatacontextRefresh(object sender, EventArgs e)
		{
			using (new Footprint())
			{
				SidePanelModel model = _viewModel.CurrentPanel;
				if (model != null && model.PanelState == PanelState.STARTED)
				{
					PanelCanvasContainer container = _canvasItemsContainer.ItemContainerGenerator.ContainerFromItem(model) as PanelCanvasContainer;
					if (container != null)
					{
						container.RefreshDataContext();
					}
				}

			}
		}

		/// <summary>
		/// Keeps the combo in step with the view model. It then closes the side panel of the host
		/// ShellWindow when nothing is visible, or, if visible panels exist but the side panel is
		/// closed, asks the tabbed container to recompute its visual state.
		/// </summary>
		void Panels_CurrentPanelChanged(object sender, EventArgs e)
		{
			if (SelectionCombo != null)
			{
				SelectionCombo.SelectedItem = _viewModel.CurrentPanel;
			}

			// Only ShellWindow parents are handled; inside other windows only the combo is
			// updated.
			ShellWindow sidepanelParentWindow = UiUtil.VisualAncestor<ShellWindow>(this) ?? CoreUiUtil.GetParentWindow(this) as ShellWindow;
			if (sidepanelParentWindow != null)
			{
                IContainSidePanel tabCage = sidepanelParentWindow;
				if (!_viewModel.HasVisiblePanels)
				{
					tabCage.CloseSidePanel();
				}
				else if (tabCage.SidePanelState == SidePanelVisualState.Closed && sidepanelParentWindow.TabbedContainer != null)
				{
					sidepanelParentWindow.TabbedContainer.UpdateSidePanelVisualState();
				}
			}
		}
		#endregion

		#region helper and public methods
		/// <summary>
		/// Counts the items in the items control. This can differ from HasPanels, which reads the
		/// view model's visible panels and is false before init.
		/// </summary>
		internal bool HasRenderedPanels
		{
			get
			{
				if (_canvasItemsContainer != null && _canvasItemsContainer.Items.Count > 0)
				{
					return true;
				}
				return false;
			}
		}

		internal bool HasPanels
		{
			get
			{
				if (_viewModel == null)
				{
					return false;
				}
				return _viewModel.HasVisiblePanels;
			}
		}

		internal void SwitchPanel(SidePanelModel panel)
		{
			ActivePanel = panel;
		}

		/// <summary>
		/// Backed by the view model's panel collection, so it is usable only after init has created
		/// _viewModel.
		/// </summary>
		internal SidePanelModel ActivePanel
		{
			get { return _viewModel.Panels.CurrentPanel; }
			set { _viewModel.Panels.CurrentPanel = value; }
		}

		/// <summary>
		/// Returns the session of the main canvas of the enclosing ShellWindow, or null if there is
		/// none. Off the UI thread, the same lookup is marshalled through Dispatcher.Invoke, which
		/// blocks the caller until the UI thread has run it.
		/// </summary>
		public ISessionInfo MainCanvasSessionInfo
		{
			get
			{
				if (UI.Thread.IsSameThread())
				{
					ShellWindow parent = UiUtil.Ancestor<ShellWindow>(this);
					ICanvasContainer container = parent != null ? parent.CanvasContainer : null;
					if (container == null)
					{
						return null;
					}
					return container.SessionInfo;
				}
				else
				{
					Func<ISessionInfo> invokeMethod = delegate()
					{
						ShellWindow parent = UiUtil.Ancestor<ShellWindow>(this);
						ICanvasContainer container = parent != null ? parent.CanvasContainer : null;
						if (container == null)
						{
							return null;
						}
						return container.SessionInfo;
					};
					return this.Dispatcher.Invoke(invokeMethod);
				}
			}
		}
		internal PanelCanvasContainer VisibleCanvasContainer
		{
			get
			{
				if (_canvasItemsContainer == null)
				{
					return null;
				}
				return _canvasItemsContainer.VisibleCanvasContainer;
			}
		}


		/// <summary>
		/// Pushes main-canvas data into the container of every started visible panel. With no
		/// session it returns without deferring anything. If the items control is not loaded yet,
		/// the call is kept in _updateContext with the same view model and replayed after
		/// generation; only the last deferred call is kept.
		/// </summary>
		internal void UpdateMainCanvasRelatedData(SidePanelViewModel viewModel)
		{
			ISessionInfo sessionInfo = MainCanvasSessionInfo;
			if (sessionInfo == null || sessionInfo.Session == null)
			{
				return;
			}
			if (_canvasItemsContainer != null)
			{
				foreach (SidePanelModel model in viewModel.VisibleSidepanelModels)
				{
					SidePanelModel Model = model;
					if (Model.PanelState != PanelState.STARTED)
					{
						continue;
					}

					PanelCanvasContainer container = _canvasItemsContainer.ItemContainerGenerator.ContainerFromItem(Model) as PanelCanvasContainer;

					if (container != null)
					{
						container.UpdateMainCanvasRelatedData();
					}
				}
			}
			else
			{
				_updateContext = delegate ()
				{
					UpdateMainCanvasRelatedData(viewModel);
				};
			}
		}

		/// <summary>
		/// Loads the current panel. It does nothing unless this control is visible and the runtime
		/// reports a login, re-initialises a disposed container, and then loads the items control's
		/// visible container; a STARTED panel navigates again only when reload is true.
		/// </summary>
		internal void Load(bool reload)
		{
			if (Visibility != Visibility.Visible || !App.FederatedRuntime.IsLoggedIn(null))
			{
				return;
			}

			using (new Footprint())
			{
				if (IsDisposed)
				{
					init();
				}

				
				// Content is null when nothing is bound, and there is nothing to load then.
				SidePanelViewModel content = _content.Content as SidePanelViewModel;
				if (content == null)
				{
					return;
				}

				PanelCanvasContainer pcc = GetCanvasContainer();
				if (pcc != null)
				{
					Load(pcc, reload);
				}
			}
		}

		/// <summary>
		/// Navigates only when the panel is not yet STARTED or a reload is requested; in either
		/// case the container is made the visible one.
		/// </summary>
		private void Load(PanelCanvasContainer pcc, bool reload)
		{
			using (new Footprint())
			{
				SidePanelModel model = pcc.DataContext as SidePanelModel;
				if (model != null && (model.PanelState != PanelState.STARTED || reload))
				{
					pcc.Host = this;
					// The navigation delegate is handed to UI.Thread.BeginRun, and the state is
					// set to STARTED right after that call. So a second Load before navigation
					// does not navigate again, and a null navigation result sets the state back to
					// NONE so that a later Load retries.
					UI.Thread.BeginRun(delegate (TaskState taskstate, object[] args)
					{
						Node node = model.Node;
						if (node == null)
						{
							// A panel without a configured node gets a synthetic web-connection
							// node with a fresh GUID id, carrying the panel's app type and URL.
							LocalSidepanelNode localPanelNode = new LocalSidepanelNode(SyntheticRuntime.WEB_CONNECTION, Guid.NewGuid().ToString());
							localPanelNode.Change.CanvAppType = model.CanavasAppType;
							localPanelNode.Change.Url = model.PanelUrl;
							node = localPanelNode;
						}
						ICanvasContainer result = pcc.AsyncNavigate(node);
						if (result == null)
						{
							model.PanelState = PanelState.NONE;
						}
					});
					model.PanelState = PanelState.STARTED;
				}
				else
				{
					Log.Debug("model=", model, ", PanelState=", (model != null) ? model.PanelState.ToString() : "n/a", ", reload=", reload);
				}

				if (model != null)
				{
					// The id of the last loaded panel is stored under its persistence identifier's
					// Sha3Hash in the side-panel settings scope and persisted at once. This
					// happens even when no navigation took place.
					string alias = model.PersistenceIdentifier.Sha3Hash();
					App.SETTINGS.Store("SidePanelAppID" + alias, model.Id, SidePanelViewModel.SidepanelSettingsScope);
					App.SETTINGS.Persist();
				}

				// Only one container is visible at a time. The previous one is hidden only while
				// it still maps to an item; a container whose item is gone yields null or
				// UnsetValue from ItemFromContainer.
				if (_lastVisibelPanelContainer != null && _lastVisibelPanelContainer != pcc)
				{
					object containerItem = _canvasItemsContainer.ItemContainerGenerator.ItemFromContainer(_lastVisibelPanelContainer);
					if (containerItem != null && containerItem != DependencyProperty.UnsetValue)
					{
						_canvasItemsContainer.SetContainerVisibility(_lastVisibelPanelContainer, Visibility.Hidden);
					}
				}
				_lastVisibelPanelContainer = pcc;
				_canvasItemsContainer.SetContainerVisibility(pcc, Visibility.Visible);
			}
		}

		/// <summary>
		/// Empties the container and then disposes its core; Dispose calls it for every panel it
		/// stops.
		/// </summary>
		internal void Unload (PanelCanvasContainer pcc)
        {
			using (new Footprint())
			{			
				pcc.AsyncEmpty();
				pcc.DisposeCore();
			}
		}

		internal PanelCanvasContainer GetCanvasContainer()
		{
			if (_canvasItemsContainer == null)
			{
				return null;
			}

			return _canvasItemsContainer.VisibleCanvasContainer;
		}

		/// <summary>
		/// Maps each item to its generated container, with a null entry for an item that has none.
		/// It returns null when the items control is not loaded.
		/// </summary>
		internal List<Object> CurrentCnavasControls
		{
			get
			{
				if (_canvasItemsContainer != null)
				{
					return _canvasItemsContainer.Items.Cast<Object>().Select(item => _canvasItemsContainer.ItemContainerGenerator.ContainerFromItem(item)).Cast<Object>().ToList();
				}
				return null;
			}
		}
		#endregion

		#region SidepanelCanvasItemsControl eventhandling

		/// <summary>
		/// Wired from XAML. If containers already exist, the deferred update runs and the first
		/// container is initialised now; otherwise both wait for the generator's StatusChanged.
		/// </summary>
		void OnSidepanelCanvasItemsControlLoaded(object sender, RoutedEventArgs e)
		{
			_canvasItemsContainer = sender as StackedSidepanelItemsControl;
			if (_canvasItemsContainer != null)
			{
				if (_canvasItemsContainer.HasItems && _canvasItemsContainer.ItemContainerGenerator.Status == GeneratorStatus.ContainersGenerated)
				{
					if (_updateContext != null)
					{
						_updateContext();
						_updateContext = null;
					}
					InitFirstContainer();
				}
				else
				{
					_canvasItemsContainer.ItemContainerGenerator.StatusChanged += OnItemContainerGeneratorStatusChanged;
				}
				_canvasItemsContainer.Unloaded += _canvasItemsContainer_Unloaded;
			}
		}

		/// <summary>
		/// Detaches the handlers and bindings and swaps in an empty collection, so the unloaded
		/// items control keeps no reference to the view model's panels.
		/// </summary>
		private void _canvasItemsContainer_Unloaded(object sender, RoutedEventArgs e)
		{
			StackedSidepanelItemsControl container = sender as StackedSidepanelItemsControl;
			container.ItemContainerGenerator.StatusChanged -= OnItemContainerGeneratorStatusChanged;
			container.SelectionChanged -= OnCanvasItemsContainerSelectionChanged;
			container.Unloaded -= _canvasItemsContainer_Unloaded;
			container.Loaded -= OnSidepanelCanvasItemsControlLoaded;
			container.IsSynchronizedWithCurrentItem = false;
			if (container.ItemsSource != null)
			{
				BindingOperations.DisableCollectionSynchronization(container.ItemsSource);
			}
			BindingOperations.ClearBinding(container, ItemsControl.ItemsSourceProperty);
			BindingOperations.ClearAllBindings(container);
			container.ClearValue(ItemsControl.ItemsSourceProperty);
			container.ItemsSource = new ObservableCollection<Object>();
		}

		/// <summary>
		/// Runs its work once: it unsubscribes itself as soon as items exist and containers have
		/// been generated.
		/// </summary>
		private void OnItemContainerGeneratorStatusChanged(object sender, EventArgs e)
		{
			if (_canvasItemsContainer.HasItems && _canvasItemsContainer.ItemContainerGenerator.Status == GeneratorStatus.ContainersGenerated)
			{
				_canvasItemsContainer.ItemContainerGenerator.StatusChanged -= OnItemContainerGeneratorStatusChanged;
				if (_updateContext != null)
				{
					_updateContext();
					_updateContext = null;
				}
				InitFirstContainer();
			}
		}

		/// <summary>
		/// Needs both the combo and the items control, so it is called from whichever Loaded
		/// handler comes second. It selects the current panel in the combo, or if none is set makes
		/// the first item current, inside a suspended selection so that no load is triggered. It
		/// then calls Load(false).
		/// </summary>
		private void InitFirstContainer()
		{
			if (SelectionCombo == null || _canvasItemsContainer == null)
			{
				return;
			}

			if (_viewModel.CurrentPanel != null)
			{
				PanelCanvasContainer pcc = _canvasItemsContainer.ItemContainerGenerator.ContainerFromItem(_viewModel.Panels.CurrentPanel) as PanelCanvasContainer;
				if (pcc != null)
				{
					using (new SuspendSelection(_suspendableSelection, _viewModel))
					{
						SelectionCombo.SelectedItem = _viewModel.CurrentPanel;
					}
				}
			}
			else
			{
				if (_canvasItemsContainer.Items.Count != 0)
				{
					PanelCanvasContainer pcc = _canvasItemsContainer.ItemContainerGenerator.ContainerFromIndex(0) as PanelCanvasContainer;
					if (pcc != null)
					{
						using (new SuspendSelection(_suspendableSelection, _viewModel))
						{
							_viewModel.CurrentPanel = _canvasItemsContainer.Items[0] as SidePanelModel;
							SelectionCombo.SelectedItem = _viewModel.CurrentPanel;
						}
					}
				}
			}
			Load(false);
		}

		#endregion

		#region switch combo box eventhandling

		/// <summary>
		/// Wired from XAML. If the items control is already loaded, the first container can be
		/// initialised now.
		/// </summary>
		void OnSelectorComboLoaded(object sender, RoutedEventArgs e)
		{
			_selectionCombo = sender as ComboBox;
			if (_canvasItemsContainer != null)
			{
				InitFirstContainer();
			}
			_selectionCombo.Unloaded += _selectionCombo_Unloaded;
		}

		/// <summary>
		/// Like the items-control unload, this clears bindings, command bindings and the command
		/// trigger, so the unloaded combo keeps no references into the view model.
		/// </summary>
		private void _selectionCombo_Unloaded(object sender, RoutedEventArgs e)
		{
			ComboBox combo = sender as ComboBox;
			combo.Unloaded -= _selectionCombo_Unloaded;
			combo.Loaded -= OnSelectorComboLoaded;
			if (combo.ItemsSource != null)
			{
				BindingOperations.DisableCollectionSynchronization(combo.ItemsSource);
			}
			BindingOperations.ClearAllBindings(combo);
			BindingOperations.ClearBinding(combo, ItemsControl.ItemsSourceProperty);
			combo.ClearValue(ItemsControl.ItemsSourceProperty);

			IEnumerable<string> itemSource = new ObservableCollection<string>();
			combo.ItemsSource = itemSource;
			combo.ItemContainerStyleSelector = null;
			combo.CommandBindings.Clear();
			CommandManager.InvalidateRequerySuggested();

			ICommandTrigger commandTrigger = CommandSource.GetTrigger(combo);
			if (commandTrigger is CommandTrigger)
            {
				(commandTrigger as CommandTrigger).RemoveTrigger(combo);
            }
		}

		/// <summary>
		/// A selection made by the user loads the newly selected panel without forcing a reload;
		/// selection made inside SuspendSelection scopes is ignored.
		/// </summary>
		private void OnCanvasItemsContainerSelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			// no SelectedCommand is allowed when this is suspended
			if (_suspendableSelection.IsSuspended == false)
			{
				if ((e.AddedItems != null) && (e.AddedItems.Count > 0))
				{
					SidePanelModel panel = e.AddedItems[0] as SidePanelModel;

					// A selection change can arrive before the Loaded handler, so the sender is
					// adopted as the items control here.
					if (_canvasItemsContainer == null)
					{
						_canvasItemsContainer = sender as StackedSidepanelItemsControl;
						InitFirstContainer();
					}

					// we do not want to create a PCC for the PC which shouldn't be loaded
					PanelCanvasContainer pcc = panel != null ? _canvasItemsContainer.ItemContainerGenerator.ContainerFromItem(panel) as PanelCanvasContainer : null;

					if (pcc != null)
					{
						Load(pcc, false);
					}
				}
			}
		}


        #endregion
        #region IDisposable
        // 1. DISPOSAL
        internal bool IsDisposed
        {
            get
            {
                return _isDisposed;
            }
        }

		internal ComboBox SelectionCombo
		{
			get
			{
				return _selectionCombo;
			}
		}

		// 2. DISPOSE

		/// <summary>
		/// Disposing the SidepanelContainer involves the disposal of the canvas
		/// itemsPresenter if the SidepanelContainer has been initiated by the CanvasTabItem
		/// 
		/// In case of the ShellWindow the SidepanelContainer is not disposed because it has been
		/// constructed in XAML and hence registers itself as sub resource. 
		/// 
		/// Note: The External SidepanelContainer will be disposed if the CanvasWindow closes.
		/// </summary>
		internal void Dispose(bool forceDispose)
		{
			// Disposal happens once per init cycle; init clears _isDisposed again.
			if (_isDisposed)
			{
				return;
			}

			// Without force, and with the parent window still open, nothing is torn down: the
			// content is unbound and the flags are set, so panels keep their state.
			if ((_parentWindow != null && _parentWindow.IsClosed == true) || forceDispose == true)
			{
				using (new SuspendSelection(_suspendableSelection, _viewModel))
				{
					if (_canvasItemsContainer != null)
					{
						// Items are first collected into a list, then each panel's container is
						// unloaded and the panel is set to STOPPED.
						List<SidePanelModel> removeModels = new List<SidePanelModel>();
						foreach (object item in _canvasItemsContainer.Items)
						{
							SidePanelModel panelModel = item as SidePanelModel;
							if (panelModel != null)
							{
								removeModels.Add(panelModel);
							}
						}

						foreach (SidePanelModel model in removeModels)
						{
							if (model != null)
							{
								PanelCanvasContainer canvasContainerToDispose = 
									_canvasItemsContainer.ItemContainerGenerator.ContainerFromItem(model) as PanelCanvasContainer;
								if (canvasContainerToDispose != null)
								{
									Unload(canvasContainerToDispose);
								}
								model.PanelState = PanelState.STOPPED;
							}
						}
					}

					_content.Content = null;
					_isInitialized = false;
					_isDisposed = true;
                    if (_viewModel != null)
                    {
                        // 3. unregister forwarders
                        _viewModel.DemandReload -= OnViewModelDemandDatacontextRefresh;
                        _viewModel.ConnectDisconnect -= OnViewModelPanelConnectDisconnectChanged;
                        _viewModel.DemandCloseSidePanel -= OnViewModelDemandCloseSidePanel;
                        // On a forced dispose with the window still open, DemandUiContainerInit
                        // stays attached, so OnDemandUiContainerInit can rebuild this container
                        // later.
                        if (_parentWindow != null && _parentWindow.IsClosed == true)
                        {
                            _viewModel.DemandUiContainerInit -= OnDemandUiContainerInit;
                        }

                        // 4. deactivate commands
                        _viewModel.DeactivateCommands();
                        // 5. remove panels, currentpanel
                        _viewModel.RemovePanels();
                        _viewModel.CurrentPanel = null;

                        // 6. de-register model (viewmodel)
                        _viewModel.Panels.CurrentPanelChanged -= Panels_CurrentPanelChanged;

                        _viewModel.IsActive = false;
					}
                }
				_content.Content = null;
				_isInitialized = false;
				_isDisposed = true;
			}

			_content.Content = null;
			_isInitialized = false;
			_isDisposed = true;
		}
        #endregion
        #region ISuspendableSelection interface
        /// <summary>
        /// Suspends selection
        /// </summary>
        public void SuspendSelection()
        {
            _suspendableSelection.SuspendSelection();
        }

        /// <summary>
        /// Allows selection
        /// </summary>
        public void AllowSelection()
        {
            _suspendableSelection.AllowSelection();
        }
        #endregion
		#region helper class - LocalSidepanelNode

		/// <summary>
		/// Minimal node type used by Load for panels that have no node of their own.
		/// </summary>
		class LocalSidepanelNode : MutableNode
		{
			public LocalSidepanelNode(dramevel.nw.nwbc.model.api.runtime.Connection connection, String id) : base(connection, id)
			{
			}
		}
		#endregion
	}






}
