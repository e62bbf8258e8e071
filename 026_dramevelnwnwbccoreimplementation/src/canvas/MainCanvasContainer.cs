using System;
using System.Collections.Generic;
using System.Windows.Forms.Integration;
using System.Windows.Forms;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.httpruntime.session;
using dramevel.nw.nwbc.extension_api.datacontext;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.runtime.implementation.datacontext.core;
using dramevel.nw.nwbc.runtime.implementation.datacontext.com_facade;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.model.api.windowexternal.implementation;
using dramevel.nw.nwbc.extension_api.plugins;
using dramevel.nw.nwbc.plugin_api;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.canvas.sapgui;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.core.implementation.FocusHandling;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
	public class MainCanvasContainer : CanvasContainerBase
	{
		private const string DataContextChangedPseudoMethod = "dramevel.MainCanvasContainer.dummyJSMethod";

		/// <summary>
		/// Data context
		/// </summary>
		private IDataContextInternal _dataContextInternal = new DataContextInternal();

		/// <summary>
		/// The recent to update when the UI is idle
		/// </summary>
		private Recent _lastRecentToUpdate;

		/// <summary>
		/// The node to update when the UI is idle
		/// </summary>
		private MutableNode _lastNodeToUpdate;

		/// <summary>
		/// Removes current canvas.
		/// </summary>
		public override void AsyncEmpty()
		{
			using (new Footprint<Ambits.Canvas>())
			{
				base.AsyncEmpty();

				// Create a fresh data context after disposing the session
				_dataContextInternal = new DataContextInternal();
			}
		}

		/// <summary>
		/// Constructor
		/// </summary>
		public MainCanvasContainer()
		{
		}

		public MainCanvasContainer(TabbedBrowsing.TabModel initItem)
		{
			TabModel.CacheContainer(initItem, this);
		}

		/// <summary>
		/// Navigates to new node.
		/// </summary>
		/// <param name="node">the node to navigate to</param>
		/// <returns>New canvas container or null if navigation was cancelled.</returns>
		public override ICanvasContainer AsyncNavigate(Node node)
		{
			using (new Footprint<Ambits.Canvas>(null, "(node)"))
			{
				if (!DoContinueAfterCheckDirty())
					return null;
				// clear the action URL stack as this method could indicate a history back navigation
				ForgetSuspendedUrls();
				// A null node is treated as navigation to the empty node rather than an error.
				if (node == null)
				{
					return AsyncNavigate(new NavigationContext(Nodes.EMPTY));
				}
				if (node.IsDisabled)
				{
					// Could be due to Multi Load Guard (wr.2848.12641)
					String titleText = Translation.Get(NwbcTextID.SH_NAVIGATION_CANCELED_TITLE);
					String noteText = Translation.Get(NwbcTextID.SH_NAVIGATION_CANCELED_MESSAGE);
					// Navigation to a disabled node is cancelled with a tray balloon and returns
					// null, the same result as a user cancelling because of unsaved data.
					NwbcTrayIcon.INSTANCE.ShowBalloon(ToolTipIcon.Info, titleText, noteText, null);

					return null;
				}

				return AsyncNavigate(new NavigationContext(node));
			}
		}

		private void ForgetSuspendedUrls()
		{
			if (_suspendedStartUrlStack.Count == 0)
			{
				return;
			}

			Log<Ambits.Canvas>.Debug("Emptying stack of suspended URLs [", _suspendedStartUrlStack.Count, "]");
			_suspendedStartUrlStack.Clear();
		}

		/// <summary>
		/// Updates the (UI) title of the recent(node)
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void OnIdleUpdateRecent(Object sender, EventArgs e)
		{
			// Updating title of the current navigation node (here: content runtime) is
			// usually done immediately when the navigated page is complete, but if there were any
			// modfications of the title (in addition to runtime but also to avoid browser corruptions)
			// done asynchronously afterwards, the recent title could get outdated. Notably WebUIs
			// change their title dynamically much later, resulting in a shadowed title in the favorites.
			// 
			// For that reason and to maintain a realiable and not depending on timing of the workspace,
			// whenever its overall UI/message queue is idle or later on user interaction, we try to update
			// the title of the recent entry to the latest one.

			ILateWorker worker = UI.Thread.GetLateWorker("Update recent title worker", 500);
			// Each idle event only schedules work on a late worker with a 500 ms delay, so a burst
			// of idle events collapses into one title update after the UI has settled.
			worker.DoLater(delegate(TaskState state, Object[] data) { _OnIdleUpdateRecent(); },
						   "Update recent title task");
		}

		private void _OnIdleUpdateRecent()
		{
			using (new Footprint<Ambits.Canvas>())
			{
				// check if the currentNode has changed and so the _lastRecentToUpdate recent and _lastNodeToUpdate != null because of an error while loading before
				if (_lastNodeToUpdate != null && _lastNodeToUpdate != ParentWindow.CanvasContainer.SessionInfo.StartupInfo.Node)
				{
					return;
				}

				// Unsubscribing before updating makes the title update run once per navigation,
				// even though OnIdle fires repeatedly.
				ParentWindow.OnIdle -= OnIdleUpdateRecent;

				// If a recent (node) got created later during the request: use the updated window title (if any)
				// as display name and update it respectively.
				//
				if (_lastRecentToUpdate != null)
				{
					_lastRecentToUpdate.DisplayName = ParentWindow._titleCopy;
					App.Current.RecentsManager.UpdateRecent(_lastRecentToUpdate);
					_lastRecentToUpdate = null;
				}

				if (_lastNodeToUpdate != null)
				{
					// Update any transient node (instance) string maintained and used e.g to
					// update the cbFav entry text (using a formerly corrupted browser title), if any.
					//
					// Note that as of now (2.5.8) actually nobody seems to use the (transient) display
					// name of the node during runtime. For that reason there is no (3.4.2 kernel)
					// mechanism to publish the updated displayname to SAPgui clients (like NWBC does)
					//
					_lastNodeToUpdate.UpdateDisplayName(ParentWindow._titleCopy);
					_lastNodeToUpdate = null;
				}
			}
		}

		/// <summary>
		/// Navigates to new node.
		/// </summary>
		/// <param name="navigationContext">the node and put to history flag to navigate to.</param>
		/// <returns>New canvas container or null if navigation was cancelled.</returns>
		public override ICanvasContainer AsyncNavigate(NavigationContext navigationContext)
		{
			using (new Footprint<Ambits.Canvas>(null, "(navigationContext)"))
			{
				// Handlers are detached before the base navigation creates the new container, so
				// events from the outgoing canvas and data context cannot reach this container
				// once its session is replaced.
				_canvas.ScreenComplete -= OnScreenComplete;
				_dataContextInternal.AsyncRefreshEvent -= FillDataContext_PluginAsync;

				// check if the ParentWindow is not null when NWBC uses AsyncEmpty
				if (ParentWindow != null)
				{
					// ParentWindow can be null here after AsyncEmpty, so the idle unsubscribe must
					// be guarded.
					ParentWindow.OnIdle -= OnIdleUpdateRecent;
				}

				ICanvasContainer newContainer = base.AsyncNavigate(navigationContext);
				if (newContainer != null)
				{
					// The cast assumes the base navigation always returns a MainCanvasContainer
					// for this class; another container type would throw here.
					PostProcessNavigation((MainCanvasContainer)newContainer, navigationContext);
					return newContainer;
				}
				else
				{
					return null;
				}
			}
		}

		/// <summary>
		/// Does some post processing after navigation
		/// </summary>
		/// <param name="canvasContainer"></param>
		/// <param name="navigationContext"></param>
		private static void PostProcessNavigation(MainCanvasContainer canvasContainer, NavigationContext navigationContext)
		{
			Node node = navigationContext.Node;

			// Add to recent list, if requested
			//
			Recent recentAdded = null;
			if (navigationContext.PutToHistory)
			{
				// The null-conditional covers a missing App.Current, but not a missing
				// RecentsManager; with no application, recentAdded stays null and only the node
				// title is updated later.
				recentAdded = App.Current?.RecentsManager.AddRecent(node);
			}

			// Update recent title if required
			//
			if ((node is MutableNode) && (node as MutableNode).DetermineDisplayNameLater)
			{
				// A null recent is stored when history was not requested, so the idle handler then
				// updates only the node's display name.
				canvasContainer._lastRecentToUpdate = recentAdded;
				canvasContainer._lastNodeToUpdate = (MutableNode)node;

				// If navigated URL is already fully loaded, an Idle workspot callback will be triggered anyway.
				// However for e.g SapGui canvas we need to wait until we haven't received any updates during a certain
				// time interval (e.g. no input events, new screen refreshs, etc.), therefore we just subscribe
				// and may update later.
				// 
				canvasContainer.ParentWindow.OnIdle += canvasContainer.OnIdleUpdateRecent;
			}
			else
			{
				// Clearing both fields stops a title update left over from an earlier navigation
				// from firing for this one.
				canvasContainer._lastRecentToUpdate = null;
				canvasContainer._lastNodeToUpdate = null;
			}

			canvasContainer.FinalSidepanelDataCtxUpdate(navigationContext);
		}

		/// <summary>
		/// Does the final dataContext updates
		/// </summary>
		/// <param name="navigationContext"></param>
		private void FinalSidepanelDataCtxUpdate(NavigationContext navigationContext)
		{
			// <-- start: this sidepanel code may block nwbc in a wait.

			// We need to check if the content node has a sidepanel attached
			CheckForSidePanel(navigationContext.Node);

			// This Update will supply the data-context with the newly appeared sidepanel
			if (_sessionInfo.Session != null && _sessionInfo.Session.Node != null)
			{
				// Subscribing both the application-data and node namespaces with the pseudo method
				// makes the facade report changes through DataContextCallbackExecutor instead of
				// calling a real script.
				IDataContext publicNodeContext = _dataContextInternal.GetComFacade(Author.ForCanvas(_sessionInfo.Session.Node), DataContextCallbackExecutor);
				publicNodeContext.subscribe(_dataContextInternal.NamespaceAppData, DataContextChangedPseudoMethod, null);
				publicNodeContext.subscribe(_dataContextInternal.NamespaceNode, DataContextChangedPseudoMethod, null);
			}

			// <-- end: this sidepanel code may block nwbc in a wait.
		}

		/// <summary>
		/// Do the first initialization.
		/// </summary>
		protected override void CanvasAndSessionCreated()
		{
			if (_canvas != null && !IsSidePanel)
			{
				var tabItem = this.DataContext as TabModel;
				if (tabItem != null)
				{
					// The tab records the session ID so that the tab can be tied to the session
					// just created.
					tabItem.SessionId = _sessionInfo.Session.Id;
				}

				_canvas.OnCreateSessionContext();
				_canvas.ScreenComplete += OnScreenComplete;
				// These subscriptions pair with the removals at the start of AsyncNavigate; adding
				// them more than once for a session would deliver each event more than once.
				_dataContextInternal.AsyncRefreshEvent += FillDataContext_PluginAsync;

				SubscribeMainEpcmEventFilter();
			}

			using (new Footprint())
			{
				// get side panel container
				IContainSidePanel sidepanelParent = ShellWindow;
				if (sidepanelParent != null)
				{
					SidepanelContainer sidePanel = sidepanelParent.GetSidePanelContainer();
				}
			}
		}

		/// <summary>
		/// Check if the given node is a new benefit URL (/sap/bc/nwbc/portal/new_benefit) for a
		/// content connection (apptype = 4128 = FPM). Either the connection would not load at
		/// all or the received redirect in would be a HTTP 302 to the portal.
		/// 
		/// Hence the new benefit should run over a portal content connection
		/// 
		/// </summary>
		/// <param name="node"></param>
		/// <returns> true if this node should run on a portal content connection </returns>
		private Boolean IsPortalUrlInNonPortalConnection(Node node)
		{
			// Current simple approach: if the connection is a PORTAL content connection, it’s always IsPortalUrlInNonPortalConnection portal connection so we can just go with it.
			// This is especially important if we want to run a portal connection without redirect.
			// Note that it is not enough to check for “portal” to collect all portal connection,
			// there are other connections too (e.g. the portal connection came from url is of type 1152).

			if (node.Connection.Type.Equals(ConnectionType.CONNECTION_TYPE_PORTAL))
				return false;

			if (node.CanvAppType == CanvasAppType.CANVAS_APPTYPE_CONTENT && FederatedRuntimeUtil.IsPortalUrl(node.Url))
				return true;


			return false;
		}

		/// <summary>
		/// Create a new session context including a session with its data context using the 
		/// given main application.  Does nothing if there is already a session context -
		/// called method R3SessionRuntimeImpl must be doing nothing in a similar case.
		/// </summary>
		/// <param name="mainApp">main application for the new session</param>
		/// <param name="callingSessionId">session ID related to the call that created the new session</param>
		/// <param name="url"></param>
		public override void CreateSessionContext(Node mainApp, SessionId callingSessionId, String url)
		{
			using (Footprint fp = new Footprint(null, "callingSessionId=", callingSessionId))
			{
				_sessionInfo = new SessionInfo();
				_sessionInfo.StartupInfo.Node = mainApp;
				// A portal URL on a non-portal, non-private connection gets a standalone Session
				// instead of one created by its connection; all other nodes use the connection's
				// own session.
				_sessionInfo.Session = IsPortalUrlInNonPortalConnection(mainApp) && !mainApp.Connection.Type.Equals(ConnectionType.CONNECTION_TYPE_PRIVATE) ? new Session(mainApp) : mainApp.Connection.CreateSession(mainApp);

				// A non-null ID whose text is empty is treated like no calling session, so no
				// relation is recorded.
				if (callingSessionId != null && !string.IsNullOrEmpty(callingSessionId.ToString()))
				{
					_sessionInfo.Session.AddRelatedSessionId(callingSessionId);
				}

				_sessionInfo.Session.SetScriptExecutor(ScriptExecutor);
				_sessionInfo.Session.SetScriptHandler(ScriptHandler);

				_sessionInfo.Session.SetDataContext(_dataContextInternal, DataCtxScriptExecutor);
				// The third argument is true only when the session reports no data context of its
				// own after the one above was attached.
				_dataContextInternal.SetCanvasNode(mainApp, url, _sessionInfo.Session.DataContextInternal == null, CanvasHWnd);

				fp.SetResult("session=" + _sessionInfo.Session);
			}
		}

		/// <summary>
		/// Dispose session context.  Clean up includes calling the platform API's
		/// DisposeSessionContext so the API can do necessary clean up.
		/// </summary>
		/// <param name="suspend">passed on to the base implementation</param>
		public override void DisposeSessionContext(bool suspend)
		{
			using (new Footprint<Ambits.Canvas>(null, "_sessionInfo=", _sessionInfo))
			{
				// The EPCM listener is removed before the session is detached so that no data
				// context event reaches a container whose session is being disposed.
				UnsubscribeMainEpcmEventFilter();
				if (_sessionInfo != null && _sessionInfo.Session != null)
				{
					// Callbacks are cleared before the base disposal so that the session can no
					// longer call back into this container's canvas while it is being torn down.
					_sessionInfo.Session.SetDataContext(null, null);
					_sessionInfo.Session.SetScriptExecutor(null);
					_sessionInfo.Session.SetScriptHandler(null);
					_sessionInfo.Session.RemoveRelatedSession();
				}

				base.DisposeSessionContext(suspend);
			}
		}


		/// <summary>
		/// Subscribes event listener for web session epcm
		/// </summary>
		private void SubscribeMainEpcmEventFilter()
		{
			using (new Footprint<Ambits.Canvas>())
			{
				if (_sessionInfo.Session is SapSession)
				{
					// Note that Sidepanel container is implemented with its own Canvas Container instance / session 
					// running in an iFrame with its own separate /EPCM/
					// 
					// Also note that currently EPCM raiseEvent is the only way for collecting DataContext
					// updates send by a Web UI

					MainEpcmApi mainEpcmApi = (((_sessionInfo.Session as SapSession).WindowExternal).epcm as MainEpcmApi);
					if (mainEpcmApi != null)
					{
						mainEpcmApi.RaiseEventListener += OnEpcmRaiseEventListener;
					}
				}
			}
		}

		/// <summary>
		/// Releases event listener for web session epcm
		/// </summary>
		private void UnsubscribeMainEpcmEventFilter()
		{
			using (new Footprint<Ambits.Canvas>())
			{
				if (_sessionInfo != null && _sessionInfo.Session is SapSession)
				{

					MainEpcmApi mainEpcmApi = (((_sessionInfo.Session as SapSession).WindowExternal).epcm as MainEpcmApi);
					if (mainEpcmApi != null)
					{
						mainEpcmApi.RaiseEventListener -= OnEpcmRaiseEventListener;
					}
				}
			}
		}

		/// <summary>
		/// Handles events raised in connected web session
		/// 
		/// Note that currently epcm raiseEvent is the only way for collecting DataContext
		/// updates send by a Web UI
		/// 
		/// </summary>
		private void OnEpcmRaiseEventListener(string nameSpace, string name, Object parameters, ref Object pReturnResult)
		{
			// --> start: this codes runs in the thread context(!) of the Web Session (e.g via script 'sap.raiseDataContextEvent()' in a nwbc-api-service connection)
			if (nameSpace == DataContextEvtNamespace && name == DataContextLoadFromXmlEventName)
			{
				// Loading replaces the data context content, while the merge event below keeps
				// existing values and adds the incoming ones; the two events differ only in this
				// flag.
				HandleLoadMergeXml(parameters, false);
				return;
			}
			if (nameSpace == DataContextEvtNamespace && name == DataContextMergeWithXmlEventName)
			{
				HandleLoadMergeXml(parameters, true);
				return;
			}
			if (nameSpace == LsapiServiceEvtNamespace && name == LsapiServiceScreenshotRequestEventName)
			{
				HandleServiceScreenshot(parameters);
				return;
			}
			// --> end: this codes runs in the thread context(!) of the Web Session script
		}

		/// <summary>
		/// Extracts the value for specified parameter names of az passed parameter string.
		/// </summary>
		/// <param name="param">Parameter string which has to be scanned</param>
		/// <param name="name">Name of the named parameter</param>
		/// <returns>Value of the named parameter</returns>
		private static string GetServiceScreenshotParamValue(string param, string name)
		{
			using (Footprint<Ambits.Canvas> fp = new Footprint<Ambits.Canvas>(null, "Parameter = ", param, "Name = ", name))
			{
				// The appended "&" lets the last pair be found the same way as earlier ones, so
				// "scope=WINDOW" yields "WINDOW" even without a trailing separator.
				param = param + "&";
				// The match is a plain substring search, so the first occurrence wins even when
				// the name is part of a longer key or of an earlier value; with "xscope=A&scope=B"
				// the result for "scope" is "A".
				int iKeyFound = param.IndexOf(name);
				if (iKeyFound < 0)
				{
					Log<Ambits.Canvas>.Warn("Name/Value pair not found in paramter");
					return null;
				}

				int iStrEnd = param.IndexOf("&", iKeyFound);
				// Because "&" was appended, a separator is always found at or after the key; these
				// checks only return null if that does not hold.
				if (iStrEnd < 0 || iStrEnd <= iKeyFound)
				{
					Log<Ambits.Canvas>.Warn("Separator not found => seems to be wrong format of parameter");
					return null;
				}
				// The value starts one character after the name, which skips the "=" without
				// checking it. For "scope=WINDOW&" the name is found at 0, so the value starts at
				// 6 and runs to the "&" at 12, giving "WINDOW".
				int iStrStr = iKeyFound + name.Length + 1;

				string Value = param.Substring(iStrStr, iStrEnd - iStrStr);
				fp.SetResult(Value);
				return Value;
			}
		}

		/// <summary>
		/// Handles events triggered by the web session epcm 'raiseEvent' method, 
		/// e.g. "DataContextEvt" 
		/// </summary>
		private void HandleServiceScreenshot(Object parameters)
		{
			using (new Footprint<Ambits.Canvas>(null, LsapiServiceEvtNamespace, "::", LsapiServiceScreenshotRequestEventName))
			{
				// Screenshot default parameter
				string sScope = "CANVAS";
				string sImgFormat = "PNG";
				string sPixFormat = "24";

				// Change default values if parameter are specified
				string sParam = parameters as string;
				if (sParam != null)
				{
					string sParamValue = GetServiceScreenshotParamValue(sParam, "scope");
					// An empty or missing value keeps the default; given values are upper-cased,
					// so "window" and "WINDOW" both select the shell window.
					sScope = String.IsNullOrEmpty(sParamValue) ? sScope : sParamValue.ToUpper();

					sParamValue = GetServiceScreenshotParamValue(sParam, "imageFormat");
					sImgFormat = String.IsNullOrEmpty(sParamValue) ? sImgFormat : sParamValue.ToUpper();

					sParamValue = GetServiceScreenshotParamValue(sParam, "pixelFormat");
					sPixFormat = String.IsNullOrEmpty(sParamValue) ? sPixFormat : sParamValue.ToUpper();
				}

				IntPtr hwnd = this.Canvas.GetCanvasHandle();
				// Any scope other than "WINDOW" captures only the canvas handle taken above;
				// unknown scopes fall back to the canvas without an error.
				if (!String.IsNullOrEmpty(sScope) && sScope == "WINDOW")
				{
					hwnd = ShellWindow.LastUsedShellWindow.HWND;
				}

				string screenshotBase64 = CoreUiUtil.GetServiceScreenshotAsBase64(hwnd, sImgFormat, sPixFormat);

				// The screenshot is captured before this check, so a session that is not a
				// SapSession still pays for the capture but gets no reply event.
				SapSession session = _sessionInfo.Session as SapSession;
				if (session == null)
				{
					return;
				}
				var epcm = (session.WindowExternal != null) ?
					(session.WindowExternal.epcm as EpcmApi) : null;

				if (epcm == null) // ie. global API disabled or session killed
				{
					Log<Ambits.Canvas>.Warn("HandleServiceScreenshot: epcm==null => Check for security or usage of shellApi ");
					return;
				}
				Object pReturnResult = null;
				// The reply goes back on the same service namespace under the receive event name,
				// carrying the Base64 image as its only payload.
				epcm.raiseEvent(LsapiServiceEvtNamespace, LsapiServiceScreenshotReceiveEventName,
					screenshotBase64, null, null, ref pReturnResult);
			}
		}

		/// <summary>
		/// Handles events triggered by the web session epcm 'raiseEvent' method, 
		/// e.g. "DataContextEvt" 
		/// </summary>
		private void HandleLoadMergeXml(Object parameters, bool mergeWithExisting)
		{
			using (new Footprint<Ambits.Canvas>(null, DataContextEvtNamespace, "::", mergeWithExisting ? DataContextMergeWithXmlEventName : DataContextLoadFromXmlEventName))
			{
				// Return the event parameter string which should contain XML data context information
				string xml = parameters as string;
				if (String.IsNullOrEmpty(xml))
				{
					Log<Ambits.Canvas>.Debug("Empy xml => do nothing");
					return;
				}


				if (_dataContextInternal != null)
				{
					// Incoming XML is credited to the current canvas node, so the later check in
					// DataContextCallbackExecutor treats the change as coming from this canvas.
					Author refreshAuthor = Author.ForCanvas(_sessionInfo.Session.Node);
					_dataContextInternal.FromXml(refreshAuthor, xml, mergeWithExisting);
				}
			}
		}

		/// <summary>
		/// Method for executing callbacks like events and methods using the web session epcm 'raiseEvent' method,
		/// e.g "DataContextChangedWithXmlEvt"
		/// </summary>
		/// <param name="callbackObject">the object to execute the method on.</param>
		/// <param name="callbackMethod">the method to execute.</param>
		private void DataContextCallbackExecutor(object callbackObject, string callbackMethod,
			Author expectedRecipient)
		{
			// A queued data context update can arrive after the window began closing; publishing
			// through a closed window's async invoker throws, so the callback is dropped.
			if (ParentWindow == null || ParentWindow.IsClosed)
			{
				// Worst race condition scenario ever seen, observed in combination with iViews:
				// (1) Close application (like: with iView open) triggers Navigation('EMPTY') to close window;
				// (2) In the close process until navigation end, an (iView side?) queued datacontext update task (e.g due to iView unloading)
				//     still feeds data into MOL via OnEpcmRaiseEventListener over socket connection and 
				//     _dataContextInternal.FromXml() code;
				// (3) _dataContextInternal is still set and available in data context, so NWBC
				//     uses the window to publish data context updates;
				// (4) _dataContextInternal.NotifyValueChange for the MOL namespace raise 'ParentWindow.asyncInvokedExecutor' mechanism;
				// (5) ParentWindow.asyncInvokedExecutor --> 
				//     throws exception due to closed async invocation window ( an _invokeRequest.Set() at the MainWindow that is alreaady destroyed);
				//
				Log<Ambits.Canvas>.Debug("Window already closed. Skipping DataContextCallbackExecutor.");
				return;
			}

			// check null because of race conditions with session disposal
			if (_sessionInfo == null || _sessionInfo.Session == null || _sessionInfo.Session.Node == null)
			{
				// Data context update for the host canvas container is currently being rendered, but has been disposed meanwhile.
				//
				// This typically happens more and more if views with bigger UI content from other canvas containers of bigger applications
				// have to be refreshed due to inter application DataContext dependencies. This in the moment decreases the chances to 
				// navigate out e.g. if iView loading a big promise dcs data reside in the render queue.
				//
				// Fortunately the overall application should work, as the render queue content - including large document - is disposed as well.
				// However console log output is polluted and marshaling effort for returning responses to the Web-based backend iView is still done;
				//
				// Solution: Employ a mechanism to stop rendering queued UI updates when the target canvas container disposed;
				//
				return;
			}

			// check if the recipient of the callback is still the same
			Author currentAuthor = Author.ForCanvas(_sessionInfo.Session.Node);
			// The callback was queued for a specific canvas author; if navigation has moved the
			// container to another node since, delivering it would hand stale data to the new
			// page.
			if (currentAuthor != expectedRecipient)
			{
				return;
			}

			IEpcmApi epcm = null;

			SapSession session = _sessionInfo.Session as SapSession;
			if (session != null)
			{
				epcm = (session.WindowExternal != null) ?
					(session.WindowExternal.epcm as EpcmApi) : null;
			}

			if (epcm == null) // ie. global API disabled or session killed
			{
				Log<Ambits.Canvas>.Warn("DataContextCallbackExecutor: epcm==null => Check for security or usage of shellApi ");
				return;
			}

			// Callbacks which need to lock will deadlock while SapSessionConnector.waitSocket(); therefore call asynced, see
			// #2265 HTMLB: NwbcHttpRname run into exception when using NWBC data context "callback".
			using (new Footprint<Ambits.Canvas>())
			{
				if (_dataContextInternal != null)
				{
					// Name of changed DC via parameter, value included
					// dramevel.DataContext.raiseDataContextEvent("http://XYZ/DataContext", "DataContextChangedWithXmlEvt", "This is the dataContext xml");					
					String dcxml = _dataContextInternal.ToXml(Author.ForCanvas(_sessionInfo.Session.Node));
					Object pReturnResult = null;
					// The whole data context, serialized for the current canvas author, is pushed
					// to the page as one XML string rather than as per-value changes.
					epcm.raiseEvent(DataContextEvtNamespace, DataContextChangedWithXmlEventName, dcxml, null, null, ref pReturnResult);
				}
			}
		}

		/// <summary>
		/// Method for executing JavaScript methods.
		/// </summary>
		/// <param name="callbackObj">the object to execute the method on.</param>
		/// <param name="callbackMethod">the method to execute.</param>
		/// <param name="args">arguments should be passed to the callback method.</param>
		/// <returns>the result of the execution.</returns>
		private Object ScriptExecutor(Object callbackObj, String callbackMethod, Object[] args)
		{
			return _canvas.ExecScript(callbackObj, callbackMethod, args);
		}

		/// <summary>
		/// Method for collecting the callback object
		/// </summary>
		/// <returns>the callback object</returns>
		private object ScriptHandler()
		{
			return _canvas.GetScriptObject();
		}

		/// <summary>
		/// Method for executing JavaScript methods for the DataContext.
		/// </summary>
		/// <param name="callbackObj">the object to execute the method on.</param>
		/// <param name="callbackMethod">the method to execute.</param>
		private void DataCtxScriptExecutor(Object callbackObj, String callbackMethod, Author expectedRecipient)
		{
			if (_sessionInfo.Session != null && _sessionInfo.Session.Node != null)
			{

				// check if the recipient of the callback is still the same
				Author currentAuthor = Author.ForCanvas(_sessionInfo.Session.Node);
				if (currentAuthor == expectedRecipient)
				{
					_canvas.ExecScript(callbackObj, callbackMethod, null);
				}
				else
				{
					Log<Ambits.Canvas>.Warn("Skipped DataCtxScriptExecutor. Author has changed in the meanwhile.\r\n" +
						"         Current=", currentAuthor, "\r\n" + "ExpectedRecipent=", expectedRecipient);
				}
			}
			else
			{
				// Reaching here means the session or its node was gone when the script callback
				// came in; nothing is executed.
				Log<Ambits.Canvas>.Error("Unexpected: no session or current node");
			}
		}

		/// <summary>
		/// Informs the canvas that it is completed.
		/// </summary>
		/// <param name="sender">the sender of the event.</param>
		/// <param name="e">arguments of the event.</param>
		private void OnScreenComplete(Object sender, EventArgs e)
		{
			if (_canvas != null)
			{
				_canvas.OnScreenComplete();
			}

			// just to give the focus back to the NWBC WindoweHost
			// (e.g. in case of canvas is COA/CMO, the client area of the browser)
			if (WinHost != null)
			{
				// The host is refocused only in L-shape focus mode and never for SAP GUI canvases.
				if (((WindowsFormsHostExtended)WinHost)._currentFocusState == FocusHandlingMode.LShape &&
					!(Canvas is SapGuiCanvas))
				{
					// see OSS note 1268785 in FF this focus call causes breakage in opened COA windows
					App.SendMsgSpyComment("MainCanvasContainer.OnScreenComplete: ", IntPtr.Zero, 0); // For use by MsgSpy
					((WindowsFormsHostExtended)WinHost).Focus();
				}
			}
			else if (RemoteBrowserHost != null)
			{
				App.SendMsgSpyComment("MainCanvasContainer.OnScreenComplete: ", IntPtr.Zero, 0); // For use by MsgSpy
				RemoteBrowserHost.Focus();
			}
			// Plugins are informed on every screen completion, so they may see repeated
			// notifications for one page.
			TriggerDataContextUpdatePlugins();
		}

		/// <summary>
		/// Get new dataContext from web ui and have MOL and Browser SO updated.
		/// </summary>
		/// <param name="sender">the sender of the event.</param>
		/// <param name="e">argument of the event.</param>
		private void FillDataContext_PluginAsync(Object sender, EventArgs e)
		{
			SapSession session = _sessionInfo.Session as SapSession;
			if (session == null)
			{
				return;
			}
			var epcm = (session.WindowExternal != null) ?
				(session.WindowExternal.epcm as EpcmApi) : null;

			Object pReturnResult = null;
			if (epcm != null)
			{
				// This optionally before calling the context callback it attempts to trigger a refresh of the datacontext in the Web UI
				epcm.raiseEvent(DataContextEvtNamespace, DataContextAsyncRefreshEventName, null,
					null, false, ref pReturnResult);
			}

			TriggerDataContextUpdatePlugins();
		}

		/// <summary>
		/// Triggers the plugins which are registered for the DataContextUserExtensionPoint
		/// for updating the content of the DataCache with the actual content in the DataCache
		/// </summary>
		private void TriggerDataContextUpdatePlugins()
		{
			try
			{
				if (_sessionInfo.Session != null)
				{
					IDataContextInternal dataContext = _sessionInfo.Session.DataContextInternal;

					if (dataContext != null)
					{
						IEnumerable<DataContextUser> dataContextUsers = App.PluginManager.GetExtensions<DataContextUser>(null);
						foreach (DataContextUser contextUser in dataContextUsers)
						{
							// use a late worker for each plugin, to guarantee that the plugin receives the final
							// data cache state, after all plugin notifications are sent
							ILateWorker worker = UI.Thread.GetLateWorker("UpdateDCviaPlugin", 300);
							worker.DoLater(
								UpdateDataContextTask(dataContext, contextUser),
								contextUser.ExtensionInfo.ImplementationType?.FullName);
						}
					}
				}
			}
			catch (Exception e)
			{
				// Plugin lookup or scheduling failures are logged and swallowed so that a faulty
				// extension cannot break screen completion or navigation.
				Log<Ambits.Canvas>.LogException(e, "Failed to update data context");
			}
		}

		/// <summary>
		/// Creates a task for updating the dataContext to a plugin
		/// </summary>
		/// <param name="context">the dataContext that needs to be updated</param>
		/// <param name="contextUser">the plugin which needs to be updated with the content of the dataContext</param>
		/// <returns>Task the creates task</returns>
		private static Task UpdateDataContextTask(IDataContextInternal context, DataContextUser contextUser)
		{
			return (delegate(TaskState state, Object[] data)
			{
				// Each plugin writes under its own author, so its changes can be told apart from
				// the canvas's.
				Author author = Author.ForPlugin(contextUser.ExtensionInfo);
				try
				{
					using (new Footprint<Ambits.Canvas>(
						"Calling DataContextUser.OnCanvasUpdated", "plugin=",
						contextUser.ExtensionInfo.ImplementationType))
					{
						// The cast requires the session's data context to be a
						// DataContextInternal; another implementation throws here and the failure
						// is only logged.
						var plugIndDCFacade = new DataContextComFacade((DataContextInternal)context, author, null);

						contextUser.OnCanvasUpdated(plugIndDCFacade);
					}
				}
				catch (Exception e)
				{
					// A failing plugin is logged and skipped; it does not stop other plugins'
					// tasks.
					Log<Ambits.Canvas>.LogException(e, "Failed to update DC via plugin: " + author);
				}
			});
		}

		/// <summary>
		/// Personalize the workarea of a SAP Gui as well as a Browser canvas.
		///  
		/// Bug 2387/2201: P&O for H5 CA in P6 Personalize WorkArea doesn't work
		/// (H5 CA WebGui Chrome & IE without Framework segment)
		/// 
		/// </summary>
		public override void PersonalizeWorkArea()
		{
			CanvasType ct = (CanvasType)Enums.ToCanvasType(_currentType);
			// Only SAP GUI canvases support work-area personalization; other canvas types ignore
			// the request.
			if (ct == CanvasType.CANVAS_TYPE_GUI)
			{
				_canvas.OnPersonalizeWorkArea();
			}
			// Note that the legacy guiarea also uses its own popup mechanism,	
			// not calling ActionManager.executeCommand
		}

		/// <summary>
		/// Invokes online help.
		/// </summary>
		public override void Help()
		{
			CanvasType ct = (CanvasType)Enums.ToCanvasType(_currentType);
			// Help is forwarded only to SAP GUI canvases; for other canvas types the call does
			// nothing.
			if (ct == CanvasType.CANVAS_TYPE_GUI)
			{
				_canvas.OnHelp();
			}
		}
	}
}
