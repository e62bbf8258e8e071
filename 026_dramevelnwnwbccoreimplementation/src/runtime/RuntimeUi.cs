using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security;
using System.Text;
using System.Windows;
using System.Windows.Input;

using dramevel.nw.nwbc.browser.ie.util;
using dramevel.nw.nwbc.browser_com.implementation.cookies;

using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.config.ServiceLandscape;

using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.desktopagent;
using dramevel.nw.nwbc.core.implementation.FocusHandling;
using dramevel.nw.nwbc.core.implementation.LogonPad.Views;
using dramevel.nw.nwbc.core.implementation.ScreenManager;
using dramevel.nw.nwbc.core.implementation.sapgui;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.theme;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;

using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.httpruntime.login.api;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.httpruntime.services;
using dramevel.nw.nwbc.httpruntime.util;

using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.runtime.search;
using dramevel.nw.nwbc.model.api.windowexternal;

using dramevel.nw.nwbc.remoting.implementation;

using dramevel.nw.nwbc.runtime.implementation;

using dramevel.nw.nwbc.sapgui_com.api;

using dramevel.nw.nwbc.sapguiruntime.core;

using dramevel.nw.nwbc.search.implementation.ui;

using dramevel.nw.nwbc.settings;

using dramevel.nw.nwbc.translation.api;

using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using NwbcThemes;

using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.info;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.util.win32;

using ToolTipIcon = System.Windows.Forms.ToolTipIcon;
using ConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;
using RemotingConnectionType = dramevel.nw.nwbc.remoting.implementation.ConnectionType;

namespace dramevel.nw.nwbc.core.implementation.runtime
{
	/// <summary>
	/// Implements two callback interfaces. NavigateInUi also has an explicit Task-returning
	/// implementation for IUiCallbacksService that forwards to the public void one.
	/// </summary>
	public class RuntimeUi : IShellUiCallback, dramevel.nw.nwbc.model.runtime.IUiCallbacksService
	{
		/// <summary>
		/// Runtime-side STA thread. StartRuntimeInBackground and OnDynamicSearchProviderAdded queue
		/// their work here, so connection activation and provider resolution do not run on
		/// UI.Thread.
		/// </summary>
		internal static readonly StaThread Thread = new StaThread("Runtime");
		private bool _startedExplicitely;
		/// <summary>
		/// When true, StartRuntimeInBackground skips logon and only raises EvContentChanged.
		/// StartRuntimeInBackground resets it to false at its start.
		/// </summary>
		private bool _demoModeWithoutLogin;
		/// <summary>
		/// Written by the Configure* helpers on the runtime thread, then read and cleared inside a
		/// task queued on the UI thread by StartupFinished, hence volatile.
		/// </summary>
		private volatile Task _startupNavigation;

		/// <summary>
		/// Assigned only by SetRuntime. Until then it is null, and members that dereference it
		/// throw.
		/// </summary>
		private FederatedRuntime _federatedRuntime;
		/// <summary>
		/// Static backing flag, set after the queued startup navigation delegate has run. It is
		/// exposed read-only through StartupNavigationTriggered.
		/// </summary>
		private static volatile bool __startupNavigationTriggered;

		/// <summary>
		/// Created only inside the delayed UI task of ShowPreloadingWindow. HidePreloadingWindow
		/// closes it and resets it to null.
		/// </summary>
		private PreloadingAnimationWindow _loadingPoup;
		/// <summary>
		/// Counter bumped by every show and every hide. A delayed show proceeds only if the value
		/// it captured is still current. Example: Show sets 1, Hide within 2000 ms sets 2, and the
		/// pending show compares 1 with 2 and creates nothing.
		/// </summary>
		private int _preloadingGeneration;

		#region implement IUiCallback

		public void UserPasswordNeeded(ref string user, ref SecureString password, out bool dataConfirmed)
		{
			using (new Footprint<Ambits.Runtime>())
			{
				// Lambdas cannot capture ref or out parameters, so the values are copied into
				// locals, changed inside the UI lambda and copied back after the blocking Run
				// returns.
				bool ldataConfirmed = false;
				string luser = user;
				SecureString lpassword = password;
				// Run blocks until the modal dialog closes, so the locals already hold the
				// dialog's results when they are copied back below.
				UI.Thread.Run((a, b) =>
				{
					UserPasswordPopUp userpassDialog = new UserPasswordPopUp();
					userpassDialog.SetWindowTitle(Translation.Get(NwbcTextID.SH_PROXY_USER_PWD_NEEDED), true);
					userpassDialog.Owner = ShellWindow.LastUsedShellWindow;
					userpassDialog.User = luser;
					userpassDialog.Password = lpassword;
					userpassDialog.ShowDialog();
					// IsConfirmed is read after ShowDialog. The user and password are copied back
					// even when the dialog was not confirmed, so callers must check dataConfirmed.
					ldataConfirmed = userpassDialog.IsConfirmed;
					luser = userpassDialog.User;
					lpassword = userpassDialog.Password;
				});
				dataConfirmed = ldataConfirmed;
				user = luser;
				password = lpassword;
			}
		}

		public void StartDesktopSearch(string query)
		{
			using(new Footprint(null, "query=", query))
			{
				// The popup window is created before the version check, but it is filled and shown
				// only on the older-kernel path.
				PopupWindow searchWindow = new PopupWindow();
				searchWindow.SizeToContent = SizeToContent.Manual;
				// Slashes and double quotes become spaces, then the whole query is wrapped in
				// quotes so it is searched as one phrase. Example: a/b "c" becomes "a b  c ". An
				// unset query is passed through unchanged.
				if(query.IsSet())
				{
					// Make sure that the desktop search window has a query that is connected.
					query = query.Replace('/', ' ');
					query = query.Replace('"', ' ');
					query = '"' + query + '"';
				}
				// Kernel 6.2 and later hand the query to the shell through the search-ms protocol.
				// Older kernels host a DesktopSearchCanvas inside the popup window instead.
				if (WindowsVersion.INSTANCE.KernelVersion >= WindowsVersion.WindowsKernelVersion.Windows6_2_Server2012)
				{
					// Opens the windows desktop search.
					SystemUtil.StartProcessWithoutExceptions("search-ms://query=" + query);
				}
				else
				{
					// The canvas reports its title through this callback, and the window title
					// becomes that title followed by the translated desktop-search suffix.
					var canvas = new DesktopSearchCanvas((title) =>
						{
							searchWindow.SetTitle(title + " - " + Translation.Get(NwbcTextID.SH_SEARCH_DESKTOP));
						});
					searchWindow.CanvasGrid.Children.Add(canvas);
					searchWindow.ShowInTaskbar = true;
					searchWindow.Show();
					ShellWindow lastUsedWindow = ShellWindow.LastUsedShellWindow;
					// Registers the popup as a child of the last used shell window before the
					// search starts.
					ScreenManager.ScreenManager.AddChildWindow(searchWindow, lastUsedWindow);
					canvas.Search(query);
				}
			}
		}

		public void OnDynamicSearchProviderAdded(Session session, string openSearchUrl)
		{
			// The resolution runs on the runtime thread inside the try/catch and the announcement
			// is then handed to the UI thread.
			Thread.RunOrBeginRun((a, b) =>
			{
				try
				{
					// Gets or creates the provider for this URL, connection and node id. It is
					// stored on the session before background resolution of its services starts.
					OpenSearchProvider provider = DynamicOpenSearchProvider.GetOrCreateOpenSearchProvider(openSearchUrl,
						session.Node.Connection, session.Node.Id);
					session.DynamicSearchProvider = provider;
					Log.Debug("Added dynamic search provider '", provider.DisplayName, "' for current page:",
						openSearchUrl);
					_federatedRuntime.ResolveDynamicOpenSearchServicesInBackground(provider);

					UI.Thread.BeginRun((c, d) =>
					{
						// The announcement setting is read on the UI thread each time, and when it
						// is false no balloon is shown.
						bool announce = NwbcConfiguration.Instance.GetSinglePropertyValue<bool>(CfgProps.ANNOUNCE_DYNAMIC_SEARCH_PROVIDER);
						if (!announce)
						{
							return;
						}
						string title = Translation.Get(NwbcTextID.SH_ANNOUNCE_DYNAMIC_SEARCHPROV_TIT);
						string msg = Translation.Get(NwbcTextID.SH_ANNOUNCE_DYNAMIC_SEARCHPROV_MSG,
							provider.DisplayName);

						// Passed to the balloon. Once it fires, it turns the announcement setting
						// off, so later providers are no longer announced.
						EventHandler callback = (i, m) =>
						{
							NwbcConfiguration.Instance.SetSinglePropertyValue(CfgProps.ANNOUNCE_DYNAMIC_SEARCH_PROVIDER,
								false);
						};
						NwbcTrayIcon.INSTANCE.ShowBalloon(ToolTipIcon.Info, title, msg, callback);
					});
				}
				catch (Exception e)
				{
					Log.LogException(e, "Failed to resolve open search provider for current page:" + openSearchUrl);
				}
			});
		}

		private void ConfigureProxySettings(SapNwbcUrl sapNwbcUrl)
		{
			// Proxy settings left pending by an earlier session are restored first, whether or not
			// the new URL has proxy settings.
			ProxyUtil.RestorePendingOriginalProxySettingsFromPreviousSession();

			if (sapNwbcUrl != null)
			{
				if (sapNwbcUrl.HasProxySettings)
				{
					// The original settings are backed up and a restore on exit is registered
					// before the URL's settings are applied, so the restore returns to the values
					// from before this change. A null URL only performs the restore above.
					ProxyUtil.BackupOriginalProxySettings();
					ProxyUtil.RestoreOriginalProxySettingsOnExit();

					ProxyUtil.SetProxySettings(sapNwbcUrl);
				}
			}
		}

		///<summary>
		///	Evaluates and selects a connection based on the command line options
		///	and configures an according startup navigation.
		///</summary>
		/// <returns>The selected connection or null if no connection has been evaluated.</returns>
		///
		internal Connection GetConnectionFromCommandLIneOptions()
		{
			// Each later source is tried only when the earlier ones returned null. Each Try*
			// helper also sets StartupNavigation when it finds a connection, so the first source
			// that matches decides both the connection and the navigation. The order is: protocol
			// URL, then shortcut file, then Url or ConnectionID.
			Connection connection = null;

			// URL of a connection (sapnwbc:// or sapnwbcs://)
			connection = connection ??
			             TryGetConnectionAndConfigureStartupNavigation(CommandLineOptions.SapNwbcUrl);

			// Path to a SAP GUI shortcut (.sap)
			connection = connection ?? TryGetSapGuiConnectionAndConfigureStartupNavigation(CommandLineOptions.SapShortcut);

			// URL of a connection & explictly/implicitly specified type
			connection = connection ?? TryGetConnectionFromCommandLineOptionsAndConfigureStartupNavigation();
			return connection;
		}
        

		/// <summary>
		/// Starts the NWBC Runtime.
		/// </summary>
		///
		public void StartRuntimeInBackground()
		{
			using (new Footprint<Ambits.Runtime>())
			{
				// Read on the calling thread before any work is queued. Holding left Ctrl forces
				// the system selection dialog even when a connection would otherwise be used.
				bool enforceSystemSelectionDialog = Keyboard.IsKeyDown(Key.LeftCtrl);
                // autologonOff is true when DISABLE_AUTOLOGON is true or the user turned AUTO_LOGON off.
                // tryToLogonFirst below therefore only becomes true when autologon is allowed.
                bool autologonOff = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgProps.DISABLE_AUTOLOGON, false)
                    || !(bool)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgProps.AUTO_LOGON, false);

				_demoModeWithoutLogin = false;
                if (_demoModeWithoutLogin)
                {
					Log.Warn("!!!!!!!!!!!!!!!!!!!!! DEMO mode is ON !!!!!!!!!!!!!!!!!!!!!");
                }
					

				// Security feature: To detect phishing attempts and non-whitelisted URLs
				bool? isHttpSecurityActivated = NwbcConfig.INSTANCE.GetSinglePropertyValue<bool?>(CfgProps.ACTIVATE_HTTP_SECURTIY_CHECK);
				// An unset nullable value counts as off. The response handler is attached before
				// the runtime work is queued.
				if (isHttpSecurityActivated.HasValue && isHttpSecurityActivated.Value)
				{
					Log.Verbose("HTTP Security check is activated by using admin option 'ActivateHttpSecurityCheck'");
					StartResponseSecurityCheck();
				}

				// Everything that follows runs on the runtime thread. Failures are logged there or
				// turned into a logon failure dialog, and never reach the caller.
				Thread.RunOrBeginRun(
					(a, b) =>
					{
						try
						{
							// Order is important. Some settings need the system type value, that is available after the process has started again.
							ConfigureProxySettings(CommandLineOptions.SapNwbcUrl);
							EnsureIeMaxParallelConnections();
							ConfigureWebbrowserFeatures();

							BrowserType browserType =
								(BrowserType)NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgProps.BROWSER_TYPE);
							if (browserType == BrowserType.WebBrowser)
							{
								// For the WebBrowser type, the feature values are also written for
								// a second executable name. Because a process name is given, that
								// call does not touch the emulation entry for the GUI client
								// executable.
								ConfigureWebbrowserFeatures("NwbcBrowserHost");
							}

							Connection connection = GetConnectionFromCommandLIneOptions();
							// Computed before the last-used fallback, so a connection found only
							// through the saved last selection does not count as given on the
							// command line.
							bool startupConnectionDetected = connection != null;

							// No connection specified as command line
							connection = connection ?? TryGetLastUsedConnectionAndConfigureStartupNavigation();

							// Auto-logon applies only to a connection that exists and only when
							// logon is not switched off.
							bool tryToLogonFirst =
								!autologonOff && connection != null;
							if (!_demoModeWithoutLogin)
							{
								// A command-line connection logs on regardless of the auto-logon
								// settings. A last-used connection logs on only when auto-logon is
								// allowed. Ctrl overrides both and opens the dialog. connection is
								// non-null here because either flag implies it.
								if ((startupConnectionDetected || tryToLogonFirst) && !enforceSystemSelectionDialog)
								{
									ShellWindow window = ShellWindow.LastUsedShellWindow;
									string serviceGuid;
									// Without any shell window the connection is activated with no
									// window id, and logon failures are handled in this method.
									if (window == null)
									{
										serviceGuid = connection.LandscapeService?.GUID;
										try
										{
											_federatedRuntime.ActivateConnection(serviceGuid, null,
												CommandLineOptions.IgnoreSSO);
										}
										catch (LogonUnsuccessfulException e)
										{
											// A failed command-line connection does not show the
											// system dialog, while a failed last-used connection
											// does.
											if (startupConnectionDetected)
												HandleUnsuccessfulLogon(e, false);
											else
												HandleUnsuccessfulLogon(e, true);
										}
										catch (Exception e)
										{
											Log.LogException(e, "Failed to initialize runtime");
										}
									}
									else
									{
										// When a shell window exists, the activation runs inside a
										// UiStatus showing the connecting title on that window. A
										// logon failure here reaches the outer catch, which always
										// shows the system dialog.
										CanvasWindowId id = window.CanvasWindowId;
										using (new UiStatus(id, Translation.Get(NwbcTextID.SH_CONNECTING_TITLE)))
										{
											serviceGuid = connection.LandscapeService?.GUID;
											_federatedRuntime.ActivateConnection(serviceGuid, id, CommandLineOptions.IgnoreSSO);
										}
									}
								}
								else
								{
									// open System Selection Dialog
									UI.Thread.BeginRun((s, y) => SelectSystemViaDialog_AtStartup_F(false));
								}
							}
							else
							{
								// Demo path: no connection is activated, and only a
								// content-changed event is raised.
								_federatedRuntime.EvContentChanged();
							}
						}
						catch (LogonUnsuccessfulException e)
						{
							HandleUnsuccessfulLogon(e, true);
						}
						catch (Exception e)
						{
							Log.LogException(e, "Failed to initialize runtime");
						}
					});
			}
			
		}


		/// <summary>
		/// Resolves a launchpad intent (e.g. "#SalesOrder-display") given at startup: the launchpad in the first locked
		/// (pinned) tab navigates to it, and the launchpad opens the target application.
		/// </summary>
		public void ResolveStartupIntent(string intent)
		{
			using (new Footprint<Ambits.Runtime>(null, "intent=", intent))
			{
				UI.Thread.RunOrBeginRun((a, b) =>
				{
					// Windows are scanned in enumeration order. The first shell window whose first
					// locked tab has a canvas receives the intent, and the return ends both the
					// loop and the lambda.
					foreach (var canvasWindow in CanvasWindow.OPEN_CanvasWindows)
					{
						ShellWindow window = canvasWindow as ShellWindow;
						// Windows that are not ShellWindow become null through the as cast, and
						// the null-conditional chain then yields no canvas for them.
						TabModel lockedTab = window?.TabbedContainer.ViewModel.Tabs.FirstOrDefault(p => p.TabType == TabType.Locked);
						Canvas canvas = lockedTab?.FetchCanvasContainer()?.Canvas;
						if (canvas != null)
						{
							// A leading hash is added when it is missing. Example:
							// "SalesOrder-display" becomes "#SalesOrder-display", which is passed
							// through ToJSString before it is placed in the script.
							string hash = intent.StartsWith("#") ? intent : "#" + intent;
							canvas.ExecScript("window.location.hash = " + hash.ToJSString() + ";");
							return;
						}
					}
					Log.Warn("No locked launchpad tab to resolve the intent ", intent);
				});
			}
		}

		internal void StartResponseSecurityCheck()
		{
			// Adds the handler each time it is called. StartRuntimeInBackground calls it when the
			// HTTP security check option is on.
			HttpInterceptor.Instance.HttpInterceptorResponse += OnHttpResponse;
		}

		internal void OnHttpResponse(object sender, HttpInterceptor.HttpInterceptorResponseArgs e)
		{
			// Responses are checked only while there is an active primary connection, because the
			// whitelist check is made against that connection.
			if (_federatedRuntime.ActivePrimaryConnection != null)
			{
				if (!SecurityUtil.IsUrlOkUsingNwbcWhitelist(e.Url, _federatedRuntime.ActivePrimaryConnection))
				{
					Log.Warn("Disabling window.external functionality because of RISKY url:", e.Url);
					// The warning dialog and the cancellation happen only on the first failing
					// URL. After window.external is made unusable, later failing responses are
					// only logged.
					if (!WindowExternalAbstract.Unusable)
					{
						WindowExternalAbstract.MakeUnusable("Navigation to " + e.Url + " not in whitelist. Javascript API limited!");
						string title = Translation.Get(NwbcTextID.SH_SECURITY_WARNING);
						string url = e.Url;
						if (url.IsSet())
						{
							var indexOf = url.IndexOf("?");
							if (indexOf >= 0)
							{
								url = url.Substring(0, indexOf);
							}
						}
						string message = Translation.Get(NwbcTextID.SH_SECURITY_API_BLOCKED, url);
						string okBtn = Translation.Get(NwbcTextID.SH_OK_BUTTON);

						MessageDialog.Form form = new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Warning,
							okBtn, okBtn);
						// Warning to user that window.external API is disabled due to potential risky Url.
						MessageDialog.Show(form);
						// Cancel navigation in order to stop loading risky Url. 
						e.Cancel = true;
					}
				}
			}
		}


		/// <summary>
		///     Function means: logon unsuccessful.
		///     E.g. UI Startup fails, or application spontaneously fails after successful login
		///     Then we make sessions unresolvable and show owning window again
		/// </summary>
		///
		public static void HandleUnsuccessfulLogon(LogonUnsuccessfulException e, bool bShowSystemDialog)
		{
			// All handling is queued on the UI thread with a 300 ms delay. A cancelled logon skips
			// the balloon and the error dialog, but it still runs the system dialog and window
			// handling further down.
			UI.Thread.BeginRun((a, b) =>
			{
				// Cancelled Logon is absolutely fine and excepted from being warned about.
				if (e.State != LogonState.Cancelled)
				{
					Log.Debug("Logon unsuccessful.");
					NwbcTrayIcon.INSTANCE.ShowBalloon(ToolTipIcon.Info,
						Translation.Get(NwbcTextID.SH_LOGON_FAILED_TRAY_TITLE, e.Connection.Name), e.Message, null);

					string txtCancelButton = Translation.Get(NwbcTextID.SH_LOGON_LOADING_FAILED_BUTTON);
					string txtTestInBrowserButton = Translation.Get(NwbcTextID.SH_TEST_IN_BROWSER_BUTTON);
					string txtShowStatusButton = Translation.Get(NwbcTextID.SH_SHOW_SYSSTAT_BUTTON);
					string systemStatusUrl = null;

					// The extra status button needs a system id and a landscape service that is an
					// IConnectionRecordDescriptor, and the URL it returns must also be non-null.
					if (e.Connection.SystemId != null)
					{
						if (e.Connection.LandscapeService is IConnectionRecordDescriptor)
							systemStatusUrl = ((IConnectionRecordDescriptor) e.Connection.LandscapeService).SingleSystemStatusUrl;
					}

					// Example: with a status URL there are three buttons (close, test in browser,
					// show status). Without one there are only the first two.
					string[] buttons = systemStatusUrl != null
						? new[] {txtCancelButton, txtTestInBrowserButton, txtShowStatusButton}
						: new[] {txtCancelButton, txtTestInBrowserButton};

					string url = e.Connection.Url;
					string chosenButton =
						MessageDialog.Show(
							new MessageDialog.Form(
								Translation.Get(NwbcTextID.SH_LOGON_LOADING_FAILED_TITLE, e.Connection.Name),
								Translation.Get(NwbcTextID.SH_LOGON_LOADING_FAILED_MSG, url, e.Message),
								MessageDialogCanvas.Icon.Error, txtCancelButton, buttons));

					// The chosen button is identified by comparing its translated text. Test in
					// browser opens the connection URL, and show status opens the status URL, both
					// through a process start.
					if (chosenButton == txtTestInBrowserButton)
					{
						TestInBrowser(url);
					}
					else if (chosenButton == txtShowStatusButton)
					{
						TestInBrowser(systemStatusUrl);
					}
				}

				// Loading failed -> Show system dialog
				if (bShowSystemDialog)
				{
					// only set the flag if OSS connection was set as system
					HttpConnection httpConnection = e.Connection as HttpConnection;
					// The reconnect variant of the dialog is requested only for an HTTP connection
					// that reports ReconnectNeeded.
					bool showReconnectDialog = httpConnection != null &&
					                           httpConnection.ReconnectNeeded;

					SelectSystemViaDialog_AtStartup_F(showReconnectDialog);
				}

				// After a failure, the last used shell window is closed. If none exists but other
				// canvas windows are open, the application keeps running. Otherwise it shuts down.
				if (ShellWindow.LastUsedShellWindow != null)
				{
					ShellWindow.LastUsedShellWindow.JustClose();
				}
				else if (CfgUtil.IsAny(CanvasWindow.OPEN_CanvasWindows))
				{
					// Do Nothing -> another Workcenterwindow is alive
				}
				else
				{
					App.CurrentApp.Shutdown();
				}
			}, 300, "Delay to allow LoginScreen to completely close and let WorkcenterWindow get active thus that MessageDialog has correct owner");
		}

		private static void TestInBrowser(string url)
		{
			SystemUtil.StartProcessWithoutExceptions(url);
		}


		private void EnsureIeMaxParallelConnections()
		{
			try
			{
				// Everything below writes to the current user's hive, and any failure is logged
				// without being rethrown.
				Registry reg = new Registry(Microsoft.Win32.Registry.CurrentUser);
				// Configure the number of maximum parallel connections.
#pragma warning disable 618
				const string travelLogPath = @"Software\Microsoft\Windows\CurrentVersion\Internet Settings";
				const string safeNetworkTimeoutOption = "MaxConnectionsPer1_0Server";
				// Under the Internet Settings key, each per-server connection limit is raised to
				// at least 10, and a missing value counts as 0. Example: a stored 6 becomes 10,
				// while 16 is left as it is.
				if ((reg.GetInteger(travelLogPath, safeNetworkTimeoutOption) ?? 0) < 10)
				{
					reg.SetInteger(travelLogPath, safeNetworkTimeoutOption, 10);
				}

				const string mainCategoryOption = "MaxConnectionsPerServer";
				if ((reg.GetInteger(travelLogPath, mainCategoryOption) ?? 0) < 10)
				{
					reg.SetInteger(travelLogPath, mainCategoryOption, 10);
				}
#pragma warning restore 618

				const string browserFeatureControlPath = @"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl";

				// Add iexplorer.exe to the max parallels configuration
				const string safeNetworkTimeoutFeature = @"\FEATURE_MAXCONNECTIONSPER1_0SERVER";
				// The FeatureControl entries for "iexplorer.exe" are written unconditionally and
				// overwrite any existing value.
				reg.SetInteger(browserFeatureControlPath + safeNetworkTimeoutFeature, "iexplorer.exe", 10);

				// Add iexplorer.exe to the max parallels configuration
				const string mainCategoryFeature = @"\FEATURE_MAXCONNECTIONSPERSERVER";
				reg.SetInteger(browserFeatureControlPath + mainCategoryFeature, "iexplorer.exe", 10);

				// Called after all writes, so that WinInet is notified once about the changed
				// option values.
				WinInetUtil.Notify_OptionSettingChanges();
			}
			catch (Exception e)
			{
				Log.LogException(e, "Failed to write IE max parallel connections setting to registry");
			}
		}

		internal void ConfigureWebbrowserFeatures(string processName = null)
		{
			using (new Footprint<Ambits.Runtime>("Configuring Webbrowser Features for " + (processName == null ? "NWBC" : processName)))
			{
				try
				{
					// A LocalMachine registry wrapper is created here, but every value below is
					// written to the current user's hive through reg.
					Registry reg = new Registry(Microsoft.Win32.Registry.CurrentUser);
					Registry regLocalMachine = new Registry(Microsoft.Win32.Registry.LocalMachine);

					// Entries are named after the executable. With no processName this is the
					// current process, and with "NwbcBrowserHost" it is "NwbcBrowserHost.exe".
					string exeNwbcFileName = (processName != null ? processName : Process.GetCurrentProcess().ProcessName) + ".exe";
					string exeSapguiClientName = Path.GetFileName(SapguiEnvironment.SapguiServerExePath);

					// Configure FEATURE_GPU_RENDERING
					bool enableRenderingOnGPU = NwbcConfiguration.Instance.GetWebbrowserFeatureValue<bool>(CfgProps.ENABLE_GPU_RENDERING);
					// Pattern for each on/off feature: when enabled, the value 1 is written for
					// both executables. When disabled, existing values are deleted rather than set
					// to 0, so the platform default applies.
					if (enableRenderingOnGPU)
					{
						reg.SetInteger(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_GPU_RENDERING", exeNwbcFileName, 1);
						reg.SetInteger(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_GPU_RENDERING", exeSapguiClientName, 1);
					}
					else
					{
						object value;
						if (reg.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_GPU_RENDERING", exeNwbcFileName, out value))
						{
							reg.DeleteValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_GPU_RENDERING", exeNwbcFileName);
						}

						if (reg.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_GPU_RENDERING", exeSapguiClientName, out value))
						{
							reg.DeleteValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_GPU_RENDERING", exeSapguiClientName);
						}
					}



					// Configure FEATURE_ENABLE_WEB_CONTROL_VISUALS
					bool enableWebControlVisuals = NwbcConfiguration.Instance.GetWebbrowserFeatureValue<bool>(CfgProps.ENABLE_WEB_CONTROL_VISUALS);
					if (enableWebControlVisuals)
					{
						reg.SetInteger(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_ENABLE_WEB_CONTROL_VISUALS", exeNwbcFileName, 1);
						reg.SetInteger(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_ENABLE_WEB_CONTROL_VISUALS", exeSapguiClientName, 1);
					}
					else
					{
						object value;
						if (reg.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_ENABLE_WEB_CONTROL_VISUALS", exeNwbcFileName, out value))
						{
							reg.DeleteValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_ENABLE_WEB_CONTROL_VISUALS", exeNwbcFileName);
						}

						if (reg.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_ENABLE_WEB_CONTROL_VISUALS", exeSapguiClientName, out value))
						{
							reg.DeleteValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_ENABLE_WEB_CONTROL_VISUALS", exeSapguiClientName);
						}
					}


					// Configure FEATURE_96DPI_PIXEL
					bool enable96DpiPixel = NwbcConfiguration.Instance.GetWebbrowserFeatureValue<bool>(CfgProps.ENABLE_96DPI_PIXEL);
					if (enable96DpiPixel)
					{
						reg.SetInteger(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_96DPI_PIXEL", exeNwbcFileName, 1);
						reg.SetInteger(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_96DPI_PIXEL", exeSapguiClientName, 1);
					}
					else
					{
						object value;
						if (reg.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_96DPI_PIXEL", exeNwbcFileName, out value))
						{
							reg.DeleteValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_96DPI_PIXEL", exeNwbcFileName);
						}

						if (reg.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_96DPI_PIXEL", exeSapguiClientName, out value))
						{
							reg.DeleteValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_96DPI_PIXEL", exeSapguiClientName);
						}
					}


					// Configure FEATURE_SCRIPTURL_MITIGATION
					bool enableScriptUrlMitigation = NwbcConfiguration.Instance.GetWebbrowserFeatureValue<bool>(CfgProps.ENABLE_SCRIPTURL_MITIGATION);
					// Script URL mitigation is configured only for this process's executable, and
					// never for the GUI client executable.
					if (enableScriptUrlMitigation)
					{
						reg.SetInteger(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_SCRIPTURL_MITIGATION", exeNwbcFileName, 1);
					}
					else
					{
						object value;
						if (reg.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_SCRIPTURL_MITIGATION", exeNwbcFileName, out value))
						{
							reg.DeleteValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_SCRIPTURL_MITIGATION", exeNwbcFileName);
						}
					}



					// Configure FEATURE_BROWSER_EMULATION - (Browser and/or Document Modes)
					/*
						Note:
						FEATURE_BROWSER_EMULATION can only be configured to a Browser Mode (that is, IE7, IE8, or IE9 mode) and not a Document Mode (that is, Standards, Quirks, or Strict modes).
						If you want to specify a document mode for content hosted in the WebBrowser control, use Internet Explorer 9 or higher, and:
						In the HTML that is loaded into the WebBrowser control, use the X-UA meta tag.
						In the HTML that is loaded into the WebBrowser control, use the X-UA-Compatible HTTP header.
						Use the ICustomDoc::SetUIHandler method.
					*/
					var emulationMode = NwbcConfiguration.Instance.GetWebbrowserFeatureValue<NwbcBrowserEmulationModeID>(CfgProps.WEB_CONTROL_BROWSER_EMULATION);
					Log.Verbose("Emulation Mode for webbrowser control is " + emulationMode);

					string ieVersion = BasicSystemInformation.InstalledInternetExplorer;
					int ieEmulationVal = BrowserHelper.GetBrowserEmulationValueFromIeVersion(ieVersion);
					// A negative value means the installed version could not be mapped. Returning
					// here skips only the emulation settings, because the feature values above
					// have already been written.
					if (ieEmulationVal < 0)
					{
						Log.Verbose("Not possible to set webbrowser emulation mode, because of a wrong ieVersion => IE Version = " + ieVersion);
						return;
					}

					if (ieEmulationVal >= 11000) // >= IE 11
					{
						object v11Override;
						// From IE 11 on, a stored IntranetCompatibilityMode value is combined with
						// a bitwise OR. Example: 11000 | 0 stays 11000. A stored value that is not
						// an int fails the cast, and the outer catch skips the remaining emulation
						// work.
						if (reg.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\BrowserEmulation", "IntranetCompatibilityMode", out v11Override))
						{
							ieEmulationVal = ieEmulationVal | (int)v11Override;
						}
					}

					// Emulation modes: AllProcesses writes both entries, CureentProcesses writes
					// this process and deletes the client entry, SapGuiProcesses writes the client
					// entry and deletes this process's entry, and Default deletes both.
					if (emulationMode == NwbcBrowserEmulationModeID.AllProcesses || emulationMode == NwbcBrowserEmulationModeID.CureentProcesses)
					{
						Log.Verbose("Write FEATURE_BROWSER_EMULATION => " + exeNwbcFileName + "=" + ieEmulationVal);
						reg.SetInteger(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_BROWSER_EMULATION", exeNwbcFileName, ieEmulationVal);
					}

					if (emulationMode == NwbcBrowserEmulationModeID.AllProcesses || emulationMode == NwbcBrowserEmulationModeID.SapGuiProcesses)
					{
						// The client executable's entry is written or deleted only when no
						// processName was given, so the extra call for the browser host leaves it
						// as the first call set it.
						if (processName == null)
						{
							Log.Verbose("Write FEATURE_BROWSER_EMULATION => " + exeSapguiClientName + "=" + ieEmulationVal);
							reg.SetInteger(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_BROWSER_EMULATION", exeSapguiClientName, ieEmulationVal);
						}
					}

					if (emulationMode == NwbcBrowserEmulationModeID.Default || emulationMode == NwbcBrowserEmulationModeID.SapGuiProcesses)
					{
						object v;
						// The flag only controls the log line. It is set only when a value was
						// actually found and deleted.
						bool deleted = false;
						if (reg.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_BROWSER_EMULATION", exeNwbcFileName, out v))
						{
							deleted = true;
							reg.DeleteValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_BROWSER_EMULATION", exeNwbcFileName);
						}

						if (deleted)
						{
							Log.Verbose("Delete FEATURE_BROWSER_EMULATION => " + exeNwbcFileName + "=" + ieEmulationVal);
						}
					}

					if (emulationMode == NwbcBrowserEmulationModeID.Default || emulationMode == NwbcBrowserEmulationModeID.CureentProcesses)
					{
						if (processName == null)
						{
							object v;
							bool deleted = false;
							if (reg.TryGetValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_BROWSER_EMULATION", exeSapguiClientName, out v))
							{
								deleted = true;
								reg.DeleteValue(@"SOFTWARE\Microsoft\Internet Explorer\MAIN\FeatureControl\FEATURE_BROWSER_EMULATION", exeSapguiClientName);
							}
							if (deleted)
							{
								Log.Verbose("Delete FEATURE_BROWSER_EMULATION => " + exeSapguiClientName + "=" + ieEmulationVal);
							}
						}
					}
				}
				catch (Exception e)
				{
					Log.LogException(e, "Failed to configure web browser features in registry");
				}
			}
		}

		///<summary>
		///	No connection selected on the command line, no logon previously performed.
		///	Configures startup navigation to the first workcenter of a connection, without pretending any selection on the
		///	command line.
		///</summary>
		///
		private void ConfigureDefaultStartupNavigation()
		{
			using (new Footprint<Ambits.Runtime>("Configuring Startup Navigation (1st Workcenter)"))
			{
				// Only stores the delegate, which overwrites any earlier one. Nothing navigates
				// until StartupFinished runs it.
				StartupNavigation = (a, b) => DefaultStartupNavigation();
			}
		}


		///<summary>
		///	No connection selected on the command line. No logon previously performed.
		///	Configures startup navigation to a SAP shortcut path or an empty SAP GUI canvas.
		///</summary>
		///
		private void ConfigureSapGuiStartupNavigation()
		{
			using (new Footprint<Ambits.Runtime>("Configuring Startup Navigation for SAP GUI only connection - empty SAP GUI canvas"))
			{
				StartupNavigation = (a, b) => SapGuiStartupNavigation();
			}
		}


		///<summary>
		///	Navigates to the active connection's workcenter, if no AppWindow is already open.
		///</summary>
		///
		private void DefaultStartupNavigation()
		{
			using (new Footprint<Ambits.Runtime>())
			{
				// Runs on the UI thread after 200 ms. Without a shell window it does nothing.
				UI.Thread.BeginRun((a, b) =>
				{
					ShellWindow window = ShellWindow.LastUsedShellWindow;
					if (window == null)
					{
						Log.Warn("No LastUsedShellWindow yet or already shutting down! -> Skipping navigation.");
						return;
					}
					// The new tab page opens only when there are no pinned tabs and the tab
					// manager is not in its initial state. If either condition fails, nothing is
					// opened.
					bool isEmpty = !App.Current.TabManager.HasPinnedTabs() && !App.Current.TabManager.IsInitial;
					if (isEmpty)
					{
						App.Current.NavigationController.NavigateToNewTabPage(LsapiNavMode.ContinueOrOverwritePinned);
					}
				}, 200, "Delay to give _canvasItemsContainer a chance to get loaded");
			}
		}

		///<summary>
		///	Navigates to an empty SAP GUI canvas if no AppWindow is already open.
		///	SAP Shortcut window will be opened if one has been specified on the command line.
		///</summary>
		///
		private void SapGuiStartupNavigation()
		{
			using (new Footprint<Ambits.Runtime>())
			{
				// Runs after 200 ms. A session is built only when a shortcut path was given, and
				// the canvas is treated as empty otherwise. Navigation happens only when there are
				// no pinned tabs.
				UI.Thread.BeginRun((a, b) =>
				{
					ShellWindow window = ShellWindow.LastUsedShellWindow;
					if (window == null)
					{
						Log.Warn("No LastUsedShellWindow yet or already shutting down! -> Skipping navigation.");
						return;
					}
					SapGuiShortcutSession session = null;
					string sapShortcut = CommandLineOptions.SapShortcut;
					if (sapShortcut.IsSet())
					{
						session = new SapGuiShortcutSession(window) {SapShortcutPath = sapShortcut};
					}
					bool emptyGuiCanvas = session == null;

					if (!App.Current.TabManager.HasPinnedTabs())
					{
						App.Current.NavigationController.NavigateToSapGuiPage(session, emptyGuiCanvas, LsapiNavMode.NewTabOrNewWindow);
					}
				}, 200, "Delay to give _canvasItemsContainer a chance to get loaded");
			}
		}


		///<summary>
		///	Finds a connection that has last been used by evaluating the configuration.
		///	Startup navigation will be configured to navigate to the the connection's workcenter.
		///</summary>
		///
		internal Connection TryGetLastUsedConnectionAndConfigureStartupNavigation()
		{
			using (new Footprint<Ambits.Runtime>())
			{
				Connection connection = null;
				// An unset saved id, or an id that matches no connection, returns null and leaves
				// StartupNavigation as it was.
				string connectionId = (string) NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgProps.LAST_SELECTED_SYSTEM_ID);
				if (connectionId.IsSet())
				{
					// Uses App.FederatedRuntime, not the _federatedRuntime field.
					connection = App.FederatedRuntime.FindConnectionById(connectionId);
				}

				if (connection != null)
				{
					ConfigureDefaultStartupNavigation();
				}
				return connection;
			}
		}


		///<summary>
		///	Finds or creates a connection by evaluating commands line parameters - SAP URL or connection ID.
		///	Startup navigation will be configured to navigate to the according NWBC Url (relative part).
		///</summary>
		///
		private Connection TryGetConnectionFromCommandLineOptionsAndConfigureStartupNavigation()
		{
			using (new Footprint<Ambits.Runtime>())
			{
				Connection connection = null;
				string sapUrl = CommandLineOptions.Url;
				string connectionId = CommandLineOptions.ConnectionID;
				// Url takes precedence over ConnectionID. With a URL, the type defaults to Abap,
				// and a protocol URL is rendered from the command-line user, client and language
				// before the connection is found or created.
				if (sapUrl.IsSet())
				{
					// The URL of a SAP ABAP system
					RemotingConnectionType connectionType = CommandLineOptions.ConfigConnectionType ?? RemotingConnectionType.Abap;
					string rendered = SapNwbcUrl.Render(sapUrl, connectionType, CommandLineOptions.User, null,
						CommandLineOptions.Client, CommandLineOptions.Language, false, null, false, null);
					var sapNwbcUrl = new SapNwbcUrl(rendered);
					connection = _federatedRuntime.GetOrCreateConnectionForStartup(sapUrl, sapNwbcUrl);
				}
				else if (connectionId.IsSet())
				{
					connection = _federatedRuntime.FindConnectionById(connectionId);
				}

				if (connection != null)
				{
					RemotingConnectionType connType = CommandLineOptions.ConfigConnectionType;
					// Only an explicitly given type is checked. Example: a connection found by id
					// whose type differs from the given type is dropped, so the caller returns
					// null and startup falls back to the last used connection.
					if (connType != null && connection.Type != connType.ToRuntimeConnectionType())
					{
						Log.Error("Type of found connection (",
							connection.Name, ":", connection.Type,
							") mismatches explicitly specified type (", connType,
							"). Will not use connection.");
						connection = null;
					}
				}

				if (connection != null)
				{
					// For a connection found by id, sapUrl is unset, so ConfigureStartupNavigation
					// returns at its null check only when the value is null.
					ConfigureStartupNavigation(connection, sapUrl, false);
				}
				return connection;
			}
		}

		///<summary>
		///	Finds or creates a connection from specified configuration in a NWBC Url.
		///	Startup navigation will be configured to navigate to the according NWBC Url (relative part).
		///</summary>
		///
		private Connection TryGetConnectionAndConfigureStartupNavigation(SapNwbcUrl sapNwbcUrl)
		{
			using (new Footprint<Ambits.Runtime>())
			{
				Connection connection = null;
				if (sapNwbcUrl != null)
				{
					if(sapNwbcUrl.IsOssConnection)
					{
						// The OSS flag is set before the connection lookup, so it stays set even
						// if no connection results. StartupFinished later uses it to fall back for
						// non-Fiori HTTP connections.
						_federatedRuntime.IsOssConnection = true;
					}
					connection = _federatedRuntime.GetOrCreateConnectionForStartup(sapNwbcUrl.LoginUrl, sapNwbcUrl);
				}

				if (connection != null)
				{
					ConfigureStartupNavigationForSapNwbcUrl(connection, sapNwbcUrl);
				}
				return connection;
			}
		}


		///<summary>
		///	Finds or creates a connection from a SAP GUI shortcut file (.sap).
		///	Startup navigation will be configured to an empty SAP GUI canvas,
		///	so that the shortcut can be opened inside of that canvas, if necessary.
		///</summary>
		///
		private Connection TryGetSapGuiConnectionAndConfigureStartupNavigation(string shortcutPath)
		{
			using (new Footprint<Ambits.Runtime>(null, "shortcutPath=", shortcutPath))
			{
				Connection connection = null;
				if (shortcutPath.IsSet())
				{
					var shortcut = new SapShortcut(shortcutPath);
					connection = _federatedRuntime.FindOrCreateConnectionForSapShortcut(SapGuiRuntime.Instance, shortcut);
				}
				if(connection != null)
				{
					ConfigureSapGuiStartupNavigation();
				}
				return connection;
			}
		}
		

		///<summary>
		///	Task is executed when the last used CanvasWindow is created.
		///</summary>
		///
		internal Task StartupNavigation
		{
			get { return _startupNavigation; }
			set { _startupNavigation = value; }
		}


		///<summary>
		///	Evaluates a NWBC Url after its connection has been found or created and configures the startup navigation
		///	accordingly.
		///</summary>
		///
		///	<paramname="connection">The selected connection.</param>
		///	<paramname="sapNwbcUrl">The NWBC Url that was specified on the command line.</param>
		///
		///	<throws>SecurityError: Startup navigation URL's domain does not match the provided NWBC URL</throws>
		///
		private void ConfigureStartupNavigationForSapNwbcUrl(Connection connection, SapNwbcUrl sapNwbcUrl)
		{
			// The footprint dereferences sapNwbcUrl. The only caller gets here only with a
			// connection created from a non-null URL.
			using (new Footprint<Ambits.Runtime>(null, "sapNwbcUrl=", sapNwbcUrl.CompleteUrl))
			{
				StartupNavigation = (a, b) =>
				{
					using (new Footprint<Ambits.Runtime>("Startup Navigation (with resolution)"))
					{
						// Without a relative target, the delegate falls back to the default new
						// tab page navigation.
						if (!sapNwbcUrl.RelativeNavigatePath.IsSet())
						{
							// no navigation target specified => open in-app in the pinned tab or a new tab
							DefaultStartupNavigation();
						}
						else
						{
							LsapiNavMode navigationMode = LsapiNavMode.ContinueOrOverwritePinned;
							bool needsResolution = sapNwbcUrl.NeedsResolution;
							// Resolution runs when the delegate executes, which is inside
							// StartupFinished's UI task, not at configuration time.
							if (needsResolution)
							{
								Node node = _federatedRuntime.ResolveNavigationUrl(connection, sapNwbcUrl);
								// Example: a node resolved to NewTabOrNewWindow counts as a new
								// window, while Do_not_change or ContinueOrOverwritePinned do not.
								bool resolvedNewWindow = node.NavigationMode != LsapiNavMode.Do_not_change &&
								                         node.NavigationMode != LsapiNavMode.ContinueOrOverwritePinned;

								using (new Footprint<Ambits.Runtime>())
								{
									UI.Thread.BeginRun((c, d) =>
									{
										SessionId callingSessionId = null;
										// new session always starts inside of a new tab and new window must be true, no matter what the resolution says
										var tempNode = new MutableNode(node);
										tempNode.Change.NavigationMode = LsapiNavMode.NewTabOrNewWindow;
										var ctx = new NavigationContext(tempNode);
										if (resolvedNewWindow || sapNwbcUrl.OpenAppWindow)
										{
											ctx.NavigationMode = LsapiNavMode.NewTabOrNewWindow;
										}
										ctx.CallingSessionId = callingSessionId;
										App.Current.NavigationController.Navigate(ctx);
									}, 500, "Delay to give _canvasItemsContainer a chance to get loaded");
								}
							}
							else
							{
								string resolvedUrl = new Uri(connection.Url).GetLeftPart(UriPartial.Authority) + "/" +
								                     sapNwbcUrl.ServerRelativePath;
								if (sapNwbcUrl.OpenAppWindow)
								{
									navigationMode = LsapiNavMode.NewTabOrNewWindow;
								}
								using (new Footprint<Ambits.Runtime>())
								{
									UI.Thread.BeginRun((c, d) =>
									{
										ShellWindow window = ShellWindow.LastUsedShellWindow;
										if (window.CanvasContainer != null)
										{
											SessionId newSessionId = null;
											// A synthetic node is built from the resolved URL and
											// shown in place, so no resolution call to the backend
											// is needed.
											MutableNode tempNode = new MutableNode(connection, null, "SYNTH:" + resolvedUrl, resolvedUrl,
												CanvasAppType.InPlace);
											tempNode.Change.NavigationMode = LsapiNavMode.NewTabOrNewWindow;
											NavigationContext context = new NavigationContext(tempNode)
											{
												NavigationMode = navigationMode,
												CallingSessionId = newSessionId
											};
											context.NavigationMode = LsapiNavMode.NewTabOrNewWindow;
											App.Current.NavigationController.Navigate(context);
										}
									}, 500, "Delay to give _canvasItemsContainer a chance to get loaded");
								}
							}
						}
					}
				};
			}
		}


		///<summary>
		///	Returns the path of an URI (scheme, domain and port removed), without trailing slash.
		///</summary>
		///
		///	<paramname="uri">An URI</param>
		///
		///	<returns>The canonical path for the given URI.</returns>
		///
		private static string CanonicalPath(Uri uri)
		{
			string x = uri.AbsolutePath;
			while (x.EndsWith("/"))
			{
				x = x.Substring(0, x.Length - 1);
			}
			return x;
		}


		///<summary>
		///	Evaluates a URL that has been specified on the command line.
		///</summary>
		///
		///	<paramname="connection">
		///		The selected connection.
		///	</param>
		///
		///	<paramname="startupUrl">
		///		The URL that was specified on the command line.
		///	</param>
		///
		///	<paramname="tempConnection">
		///		<value>true</value> to consider connection temporary,
		///		e.g. visit <paramref name="startupUrl"/> and remove connection afterwards.
		///	</param>
		///
		///	<throws>SecurityError: Startup navigation URL's domain does not match the provided NWBC URL</throws>
		///
		private void ConfigureStartupNavigation(Connection connection, string startupUrl, bool tempConnection)
		{
			using (new Footprint<Ambits.Runtime>(null, "(old) startupUrl=", startupUrl))
			{
				if (startupUrl == null)
					return;

				// Detect if open_app has been appended, and if yes remove it
				const string openAppSuffix = "nwbc_openapp";
				// The suffix counts only at the very end, after either & or ?. The removal takes
				// off the suffix plus its one separator character. Example: "...?x=1&nwbc_openapp"
				// becomes "...?x=1".
				bool openApp = startupUrl.EndsWith("&" + openAppSuffix) || startupUrl.EndsWith("?" + openAppSuffix);
				if (openApp)
				{
					startupUrl = startupUrl.Remove(startupUrl.Length - (openAppSuffix.Length + 1));
				}

				// Browser is navigated, when
				// * special "NWBCFv3" command containing '&nwbc_openapp' suffix is encountered, or
				// * temporary connection gets the special command
				// If browser is navigated, a new window is opened.
				if (!openApp && tempConnection)
					return;

				bool startupUrlDiffersNWbcUrl;
				try
				{
					Uri configBaseUrl = new Uri(connection.Url);
					Uri x = new Uri(startupUrl);
					startupUrlDiffersNWbcUrl = CanonicalPath(configBaseUrl) != CanonicalPath(x);
				}
				catch (Exception e)
				{
					Log.LogException(e, "Invalid URL");
					// An unparsable URL is logged and treated as matching, so by itself it
					// configures no navigation.
					startupUrlDiffersNWbcUrl = false;
				}

				// Open App if special '&nwbc_openapp' suffix is encountered, 
				if (openApp || startupUrlDiffersNWbcUrl)
				{
					// When this branch is not taken, StartupNavigation keeps its earlier value,
					// which may be null, and StartupFinished then configures the default
					// navigation.
					StartupNavigation = (a, b) =>
					{
						using (new Footprint<Ambits.Runtime>("Startup Navigation Opening a new AppWindow"))
						{
							ShellWindow window = ShellWindow.LastUsedShellWindow;
							if (window.CanvasContainer != null)
							{
								MutableNode tempNode = new MutableNode(connection, null, "SYNTH:" + startupUrl, startupUrl,
									CanvasAppType.InPlace);
								var context = new NavigationContext(tempNode)
								{
									NavigationMode = LsapiNavMode.NewTabOrNewWindow
								};
								// The delegate already runs on the UI thread. The navigation is
								// queued once more so that it happens after the current UI task.
								UI.Thread.BeginRun((c, d) =>
								{
									App.Current.NavigationController.Navigate(context);
								});
							}
						}
					};
				}
			} // Footprint
		}


		///<summary>
		///	Activates the window for logon dialog.
		///</summary>
		///
		///<ParamName="reconnectNeeded">
		///	If connection details of a OSS connection changed.
		///</ParamName>
		///
		private static void SelectSystemViaDialog_AtStartup_F(bool reconnectNeeded)
		{
			var windowTitle = Translation.Get(NwbcTextID.SH_CONNECTION_SELECTION_DIALOG_TITLE);
			// An open dialog is recognised by its translated window title, so any top-level window
			// with that title counts as the dialog.
			IntPtr systemDialogHandle = Native.FindWindow(null, windowTitle);

			if (systemDialogHandle == IntPtr.Zero)
			{
				// no dialog found
				var loginWindow =
#pragma warning disable 612
					SystemSelectionScreen.GetSystemSelector(reconnectNeeded);
#pragma warning restore 612
				// A hidden selector is shown, and one that is already visible is only activated.
				if (!loginWindow.IsVisible)
					loginWindow.Show();
				else
					loginWindow.Activate();
			}
			else
			{
				// we found an open window
				Native.SetForegroundWindow(systemDialogHandle);
				// An existing dialog is brought to the foreground and shown with SW_SHOWNA, which
				// shows it without activating it.
				Native.ShowWindow(systemDialogHandle, Native.SHOWWINDOW.SW_SHOWNA);
			}
		}

		public void SetRuntime(FederatedRuntime federatedRuntime)
		{
			_federatedRuntime = federatedRuntime;
		}

		public object GetSapGuiShortCutSession(string shortCutPath)
		{
			// Returns null when there is no shell window yet. Otherwise it wraps the shortcut file
			// in a session bound to that window.
			ShellWindow window = ShellWindow.LastUsedShellWindow;
			if (window == null)
			{
				Log.Warn("No LastUsedShellWindow yet or already shutting down! -> Skipping navigation.");
			}
			else
			{
				var shortcut = new SapShortcut(shortCutPath);
				return new SapGuiShortcutSession(window) {Shortcut = shortcut};
			}
			return null;
		}


		public int ShowModalDialog(int type, string title, string message, int buttons)
		{
			using (var footprint = new Footprint<Ambits.Runtime>(null, " type=", type,
				" title=", title, " message=", message, " buttons=", buttons))
			{
				// The default of 2 is the result for any button other than OK, and also for a
				// dialog closed without a button.
				int pressedButtonResult = 2; // 1 = OK, 2 = abort/cancel

				int ret = (int) UI.Thread.Run((a, b) =>
				{
					PopupWindow popupWindow = new PopupWindow();
					popupWindow.Width = 500;
					popupWindow.Height = 300;
					popupWindow.Owner = ShellWindow.LastUsedShellWindow;
					// When there is no shell window, the owner falls back to the active or last
					// used canvas window. It may still be null.
					if (popupWindow.Owner == null)
					{
						popupWindow.Owner = GetActiveWindow();
					}
					popupWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner;

					MessageDialogCanvas canvas = new MessageDialogCanvas(new MessageDialog.Form());
					popupWindow.CanvasGrid.Children.Add(canvas);

					popupWindow.SetTitle(title);
					canvas.SetMessage(message);

					// Type 1, 2 and 3 select the error, warning and information icons. Any other
					// value keeps the canvas's default icon.
					switch (type)
					{
						case 1:
							canvas.SetIcon(MessageDialogCanvas.Icon.Error);
							break;
						case 2:
							canvas.SetIcon(MessageDialogCanvas.Icon.Warning);
							break;
						case 3:
							canvas.SetIcon(MessageDialogCanvas.Icon.Information);
							break;
					}

					string OK = Translation.Get(NwbcTextID.SH_OK_BUTTON);

					// "Cancel" localized
					string Cancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);

					// callback for any pressed button
					PopupBase.ButtonPressed buttonCallback = (string buttonPressed) =>
					{
						// Buttons are told apart by their translated text, and only the OK text
						// yields 1. Example: buttons=3 and the user presses Cancel gives 2.
						if (buttonPressed == OK)
							pressedButtonResult = 1;
						popupWindow.JustClose();
					};

					// Only the values 1, 2 and 3 add buttons. Any other value shows the dialog
					// without calling InitButtons.
					switch (buttons)
					{
						case 1:
							// OK
							popupWindow.InitButtons(buttonCallback, OK, OK);
							break;
						case 2:
							// CANCEL
							popupWindow.InitButtons(buttonCallback, Cancel, Cancel);
							break;
						case 3:
							// OK, CANCEL
							popupWindow.InitButtons(buttonCallback, OK, OK, Cancel);
							break;
					}

					popupWindow.ShowDialog();

					return pressedButtonResult;
				});

				footprint.SetResult(ret);
				return ret;
			}
		}

		private static Window GetActiveWindow()
		{
			try
			{
				// VerifyAccess throws when called off the UI thread, and the catch then returns
				// null.
				App.Current.VerifyAccess();
				if (App.Current != null && CanvasWindow.OPEN_CanvasWindows.Any())
				{
					// Preference order: the active canvas window, then the last used one if it is
					// not closed, otherwise null.
					if (CanvasWindow.ActiveWindow != null)
						return CanvasWindow.ActiveWindow;

					if (CanvasWindow.LastUsedCanvasWindow != null && !CanvasWindow.LastUsedCanvasWindow.IsClosed)
						return CanvasWindow.LastUsedCanvasWindow;
					return null;
				}

				return null;
			}
			catch (Exception)
			{
				return null;
			}
		}

		public void TitleChanged(SessionId sessionId, string title)
		{
			using (new Footprint<Ambits.Runtime>(null, "sessionId=", sessionId, " title=", title))
			{
				UI.Thread.RunOrBeginRun((a, b) =>
				{
					// A session without a tab is ignored.
					var tab = sessionId.FetchTab();
					if (tab != null)
					{
						tab.Title = title;
					}
				});
			}
		}

		public void CloseCanvas(SessionId sessionId)
		{
			using (new Footprint<Ambits.Runtime>(null, "sessionId=", sessionId))
			{
				UI.Thread.RunOrBeginRun((a, b) =>
				{
					using (new Footprint<Ambits.Runtime>("EvCloseSession (asyncUI)", "sessionId=", sessionId))
					{
						// Get corresponding CanvasContainer or PopupWindow to sessionId
						MainCanvasContainer canvasContainer = sessionId.FetchTab().FetchCanvasContainer();
						PopupWindow popupWindow = sessionId.TryFindPopupWindow();
						// A tab whose container shows an overlay popup is not closed. If the
						// session owns a popup window, that window is closed instead. Otherwise
						// only a warning is logged.
						if (canvasContainer != null && !canvasContainer.ContainsOverlayPopup)
						{
							// The tab app is marked closed before the tab itself is closed.
							canvasContainer.SetTabAppClosed();
							canvasContainer.CloseTab();
						}
						else if (popupWindow != null)
						{
							popupWindow.CloseWindow();
						}
						else
						{
							Log.Warn("could not find CC to close for given sessionId: " + sessionId +
							         ", or canvas container contains overlay popup and therefore closing is blocked");
						}
					}
				});
			}
		}

		public void OnFoundationResumeLastSuspendedURL(Connection connection, SessionId sessionId)
		{
			UI.Thread.RunOrBeginRun((a, b) =>
			{
				using (new Footprint<Ambits.Runtime>())
				{
					// Only moves the resume request onto the UI thread. The navigation controller
					// does the work.
					App.Current.NavigationController.OnFoundationResumeLastSuspendedUrl(connection, sessionId);
				}
			});
		}

		public void OnFoundationResumeSuspendedURL(Connection connection, SessionId sessionId, string url, bool toHistory,
			Postbody postBody)
		{
			UI.Thread.RunOrBeginRun((a, b) =>
			{
				using (new Footprint<Ambits.Runtime>())
				{
					App.Current.NavigationController.OnFoundationResumeSuspendedUrl(connection, sessionId, url, toHistory, postBody);
				}
			});
		}

		public string GetStartUrl(SessionId id)
		{
			// Synchronous on the UI thread. The tab's canvas container start URL comes first, then
			// the URL of the side panel session's node, otherwise null.
			return (string) UI.Thread.Run((a, b) =>
			{
				var canvasContainer = id.FetchTab().FetchCanvasContainer();
				if (canvasContainer != null)
				{
					ISessionInfo sessionInfo = canvasContainer.SessionInfo;
					return sessionInfo.StartupInfo.StartURL;
				}

				SidePanelModel sidepanel = id.FetchSidepanel();
				if (sidepanel != null)
				{
					PanelCanvasContainer panelCanvasContainer = sidepanel.FetchPanelCanvasContainer();
					ISessionInfo sessionInfo = panelCanvasContainer?.SessionInfo;
					if (sessionInfo?.Session != null && sessionInfo.Session.Node != null)
					{
						return sessionInfo.Session.Node.Url;
					}
					return null;
				}

				return null;
			});
		}

		public void LogOffInUi(string logOffUrl)
		{
			UI.Thread.BeginRun((a, b) =>
			{
				ShellWindow window = ShellWindow.LastUsedShellWindow;
				// Acts only when the last shell window has a container holding an
				// ISapBrowserCanvas. A null log-off URL closes the whole application instead of
				// sending a URL.
				if (window.CanvasContainer != null)
				{
					ISapBrowserCanvas canvasInUI = window.CanvasContainer.Canvas as ISapBrowserCanvas;
					if (canvasInUI != null)
					{
						if (logOffUrl == null)
						{
							App.ProcessLifecycle.CloseApp();
						}
						else
						{
							canvasInUI.SendLogOffUrl(logOffUrl, true);
						}
					}
				}
			});
		}

		public IntPtr GetHandleOfActiveWindow()
		{
			// Zero when no canvas window has been used yet.
			object handle = UI.Thread.Run((a, b) =>
				CanvasWindow.LastUsedCanvasWindow == null ? IntPtr.Zero : CanvasWindow.LastUsedCanvasWindow.HWND);
			return (IntPtr) handle;
		}

		public void NavigateInUi(NavigationContext context)
		{
			UI.Thread.BeginRun((a, b) =>
			{
				App.Current.NavigationController.Navigate(context);
			});
		}

		System.Threading.Tasks.Task dramevel.nw.nwbc.model.runtime.IUiCallbacksService.NavigateInUi(NavigationContext context)
		{
			// The returned task is already completed, although the navigation has only been queued
			// on the UI thread.
			NavigateInUi(context);
			return System.Threading.Tasks.Task.CompletedTask;
		}

		public string ShowWarning(string title, string message, string defaultButton, params string[] buttons)
		{
			// Runs on the caller's thread and returns the text of the chosen button.
			return MessageDialog.Show(new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Warning,
				defaultButton, buttons));
		}

		public void StartupFinished(Connection connection, string error)
		{
			using (new Footprint<Ambits.Runtime>(null, "ErrCode=", error))
			{
				if (connection == null)
				{
					// Throws before any side effect, including the desktop agent update.
					throw new ArgumentNullException(nameof(connection));
				}

				UpdateDesktopAgent();
				
				HttpConnection httpConnection = connection as HttpConnection;
				if (httpConnection != null && !httpConnection.IsFiori)
				{
					// OSS startups fall back to the web GUI only for non-Fiori HTTP connections.
					if (_federatedRuntime.IsOssConnection)
					{
						Log.Warn("Because NWBC has been started from an OSS connection fallback to Webgui");
						SapguiEnvironment.INSTANCE.SetFallbackToWebgui();
					}
				}

				// Blocking UI work: the flow direction follows the backend's RTL parameter, and
				// accessibility mode, once on, stays on, because the backend flag is combined with
				// the current setting by OR.
				UI.Thread.Run((a, b) =>
				{
					if (connection.Type == ConnectionType.Http)
					{
						AccSettingsC accessoSettings = Settings.INSTANCE.AccSettings;
						if(httpConnection != null)
						{
							if (httpConnection.GetSysParamValueAsBool(SystemInfoParamT.RTL))
							{
								App.FlowDirection = FlowDirection.RightToLeft;
								accessoSettings.IsRtl = true;
							}
							else
							{
								App.FlowDirection = FlowDirection.LeftToRight;
								accessoSettings.IsRtl = false;
							}

							bool webUiAccMode = httpConnection.GetSysParamValueAsBool(SystemInfoParamT.IS_ACCESSIBLE_USER);
							accessoSettings.IsAccMode = (webUiAccMode || accessoSettings.IsAccMode);
						}

						try
						{
							string wdaValue = App.GetSystemParam(SystemInfoParamT.WEBDYNPRO_URL);
							if (wdaValue != null && !wdaValue.Equals(string.Empty))
							{
								// The WDA parameter is applied to every non-HCB theme. An @ after
								// the first character also sets the service map parameter.
								// Example: "x@y" sets both, while "@y" sets only the WDA value.
								bool webdyproUVisible = wdaValue.IndexOf('@') > 0;
								foreach (Theme theme in ThemeManager.CurrentInstance.Themes)
								{
									if (!theme.IsHCB)
									{
										theme.WdaUrlParameterValue = wdaValue;
										if(webdyproUVisible)
										{
											theme.BrowserServiceMapUrlParameterValue = wdaValue;
										}
									}
								}
							}
							else
							{
								// A missing or empty parameter restores both theme values to their
								// initial state.
								foreach (Theme theme in ThemeManager.CurrentInstance.Themes)
								{
									if (!theme.IsHCB)
									{
										theme.RestoreInitialValue("WdaUrlParameterValue");
										theme.RestoreInitialValue("BrowserServiceMapUrlParameterValue");
									}
								}
							}
						}
						catch (Exception)
						{
							Log.Warn("Theme value not dilivered from backend!");
						}
					}
				});

				_federatedRuntime.EvContentChanged();

				// Captured once, so all later branches use the same online state.
				bool isOnline = connection.Status.State == ConnectionState.Online;

				// On error, no default navigation is configured, but a delegate configured earlier
				// stays in place.
				if (error.IsSet())
				{
					Log.Error("Error occured during start-up of foundation: " + error);
				}
				else if (StartupNavigation == null)
				{
					// No connection and navigation configured on CMD Line
					ConfigureDefaultStartupNavigation();
				}

				// A connection of the SapGui type always replaces any configured delegate with the
				// GUI canvas navigation.
				if (connection.Type == ConnectionType.SapGui)
				{
					ConfigureSapGuiStartupNavigation();
				}

				if (StartupNavigation != null)
				{
					if (isOnline)
					{
						// The delegate runs right after the current queued work. Afterwards it is
						// cleared and the static flag is set, so it runs at most once per
						// configuration.
						UI.Thread.BeginRun((state, args) =>
						{
							StartupNavigation(state, args);
							StartupNavigation = null;
							StartupNavigationTriggered = true;
						}, 0, "Processing Startup Navigation"
							// Execute this task right after creation of ShellWindow thus giving ShellWindow a chance to properly render and open up
							);
					}
					else
					{
						// Offline, the pending navigation is discarded, not kept for later.
						StartupNavigation = null;
					}
				}
				else
				{
					Log.Debug("No startup navigation set");
				}

				string pathToThemeCSS = null;
				if (isOnline && httpConnection != null && !httpConnection.IsFiori)
				{
					List<BackendTheme> themes = null;
					string flag = httpConnection.GetSysParamValue(SystemInfoParamT.STYLESHEET_FLAG);
					// Backend themes are fetched only when the stylesheet flag is set. Otherwise
					// null is passed to the CSS loader.
					if (flag.IsSet())
					{
						themes = ThemesService.GetThemes(httpConnection);
					}
					pathToThemeCSS = WebServiceUtil.LoadBackendThemeCss(themes);
					if(!String.IsNullOrEmpty(pathToThemeCSS))
					{
						UI.Thread.Run((a, b) =>
						{
							if (ThemeManager.CurrentInstance.LoadCustomerTheme(pathToThemeCSS, WebServiceUtil.GetThemeRoot()))
							{
								if (!ThemeManager.CurrentInstance.CurrentTheme.IsHCB)
								{
									// A custom theme is switched to only when the current theme is
									// not HCB, but it is applied in both cases.
									ThemeSwitch.SwitchTheme(ThemeManager.CurrentInstance.CustomTheme);
								}

								ThemeManager.CurrentInstance.ApplyCustomerTheme();
							}
							else
							{
								// A failed load resets the path inside the blocking Run, so the
								// check below falls back to the standard theme.
								pathToThemeCSS = null;
							}
						});						
					}
				}
				if(pathToThemeCSS == null)
				{
					SwitchBackToLastSelectedStandardTheme();
				}

				// The no-content message is shown only for online non-Fiori HTTP connections whose
				// runtime has no content. Status details, when present, are appended.
				if (isOnline && httpConnection != null && !httpConnection.IsFiori && _federatedRuntime.HasEmptyContent())
				{
					Log.Debug("Content is empty");
					var sb = new StringBuilder();
					if (connection.Status.State == ConnectionState.Online)
					{
						var details = connection.Status.Details;
						if (details.IsSet())
						{
							var connectionDetails = Translation.Get(NwbcTextID.SH_NO_CONTENT_DETAILS, connection.Name);
							sb.AppendLine().Append(connectionDetails).AppendLine(details);
						}
					}
					string okBtn = Translation.Get(NwbcTextID.SH_OK_BUTTON);
					string title = Translation.Get(NwbcTextID.SH_NO_CONTENT_HEADER);
					string message = Translation.Get(NwbcTextID.SH_NO_CONTENT_TEXT);
					if (sb.Length > 0)
					{
						message += "\n" + sb;
					}

					MessageDialog.Show(new MessageDialog.Form(title, message, MessageDialogCanvas.Icon.Information,
						okBtn, okBtn));
				}

				// Runs last, after the startup dialogs.
				VerifyCommandsWithSameKeys();
			}
		}

		private void SwitchBackToLastSelectedStandardTheme()
		{
			UI.Thread.Run((a, b) =>
			{
				// Both branches below persist the resulting theme name under this key, so the next
				// startup can restore it.
				var prevThemeManager = App.SETTINGS.Fetch("LastSelectedStandardTheme");
				Theme curTheme = ThemeManager.CurrentInstance.CurrentTheme;

				var propChecked = NwbcConfig.INSTANCE.GetSinglePropertyValue(CfgProps.THEME, false);
				var cfgProp = NwbcConfig.INSTANCE.GetSingleProperty(CfgProps.THEME);
				var propThemeName = propChecked as string;
				var readOnly = cfgProp.IsReadOnly;
				Theme newTheme = null;
				// No break is used, so if several themes share the display name, the last match
				// wins.
				foreach (Theme theme in ThemeManager.CurrentInstance.Themes)
				{
					if (theme.DisplayName.Equals(propThemeName))
					{
						newTheme = theme;
					}
				}
				// A read-only theme setting wins when it names a theme other than the current one.
				if (readOnly && newTheme != null && (curTheme != newTheme))
				{
					ThemeSwitch.SwitchTheme(newTheme);
					NWBCFocusManager.RefreshResources();
					App.SETTINGS.Store("LastSelectedStandardTheme", newTheme.Name);
					App.SETTINGS.Persist();
				}
				else if (prevThemeManager != null && !readOnly)
				{
					// When the setting is writable, the stored theme is reapplied if it differs
					// from the current one. "CUSTOM" is always reapplied.
					if ((ThemeManager.CurrentInstance.CurrentTheme.Name != prevThemeManager) ||
					    prevThemeManager == "CUSTOM")
					{
						ThemeManager.CurrentInstance.SwitchToStandardTheme(prevThemeManager);
						App.SETTINGS.Store("LastSelectedStandardTheme", ThemeManager.CurrentInstance.CurrentTheme.Name);
						App.SETTINGS.Persist();
					}
				}
			});
		}

		private static void VerifyCommandsWithSameKeys()
		{
			var dict = NwbcConfiguration.Instance.GetCommandsWithSameKeys();
			if (dict != null && dict.Count > 0)
			{
				var sb = new StringBuilder("");
				foreach (var command in dict)
				{
					var keyGesture = command.Value.KeyGesture;
					// One line per conflict, with the spaces removed from the command key.
					// Example: "Open Tab" bound to Ctrl+T becomes "OpenTab - Control + T".
					sb.AppendLine(command.Key.Replace(" ", "") + " - " + keyGesture.Modifiers + " + " + keyGesture.Key);
				}

				string message = Translation.Get(NwbcTextID.SH_SHORTCUTS_USED_ALREADY, sb.ToString());
				string okBtn = Translation.Get(NwbcTextID.SH_OK_BUTTON);
				// The choice is remembered under this id and expires after 30 days, after which
				// the warning appears again.
				var form = new MessageDialog.Form("Warning", message, MessageDialogCanvas.Icon.Warning, okBtn, okBtn)
				{
					ChoiceId = "ShowCommandsWithSameKeys",
					PermanentlyPersistChoice = true,
					CanChoiseExpire = true,
					WillExpireInTimeSpan = new TimeSpan(30, 0, 0, 0, 0)
				};

				MessageDialog.Show(form);
			}
		}

		public static bool StartupNavigationTriggered
		{
			get { return __startupNavigationTriggered;  }
			private set { __startupNavigationTriggered = value; }
		}


		/// <summary>
		///   for nested containers this function is more or less useless. but at least it makes the UseCase run.
		/// </summary>
		/// <param name="sessionId">SessionId</param>
		/// <param name="nodeId">The nodeid, which should be highlighted</param>
		public void HighlightNode_Async(SessionId sessionId, string nodeId)
		{
			using (new Footprint<Ambits.Runtime>(null, "sessionId=", sessionId, " nodeId=", nodeId))
			{
				// An unset node id does nothing. A missing tab or node is logged and ignored. Runs
				// on the caller's thread.
				if (nodeId.IsSet())
				{
					var tab = sessionId.FetchTab();
					if (tab == null)
					{
						Log.Warn("No tab found for session ", sessionId);
						return;
					}
					MainCanvasContainer canvasContainer = tab.FetchCanvasContainer();
					if (canvasContainer != null)
					{
						Node node = canvasContainer.SessionInfo.Session.Connection.FindNode(nodeId);
						if (node == null)
						{
							Log.Warn("Could not find node with id ", nodeId);
							return;
						}
						// Replacing the tab's navigation context with one for the node is what
						// highlights it.
						tab.NavigationContext = new NavigationContext(node);
					}
				}
			}
		}


		///<summary>
		///	Informs the Desktop Agent (NDA) about a new connection.
		///</summary>
		///
		public void UpdateDesktopAgent()
		{
			Connection connection = _federatedRuntime.ActivePrimaryConnection;
			if (connection != null)
			{
				string systemId = connection.SystemId;
				// When the connection has no system id, an HTTP connection's system id is taken
				// from the backend parameters.
				if (!systemId.IsSet() && connection is HttpConnection)
				{
					HttpConnection httpConnection = connection as HttpConnection;
					systemId = httpConnection.GetSysParamValue(SystemInfoParamT.SYSTEM_ID);
				}
				// The desktop agent receives the landscape GUID together with the connection's
				// name, client, user and language, and a zero window handle.
				NdaHandler.Instance.SendSetConnection(IntPtr.Zero,
					connection.LandscapeService.GUID, systemId, connection.Name, connection.Client,
					connection.CurrentUser,
					connection.Language);
			}
		}

		///<summary>
		///	Performs a sychronous call to the Desktop Agent (NDA) to obtain a connection state for a given name.
		///
		///	Called, when NWBC is trying to login to a specific connection.
		///</summary>
		///
		///	<paramname="name">Name of the connection in NDA that shall be looked up.</param>
		///
		///	<returns>The connection state found. @see <seealso cref="ConnectionState"/>.</returns>
		///
		public ConnectionState NdaGetConnectionState(string name)
		{
			// Synchronous call into the desktop agent handler.
			return NdaHandler.Instance.GetConnectionStatus(name);
		}

		public void NdaSetLoginData(object loginData)
		{
			// Anything that is not LoginData is passed on as null.
			NdaHandler.Instance.SendSetLoginData(loginData as LoginData);
		}

		public object NdaGetLoginData(string connectionName)
		{
			return NdaHandler.Instance.GetLoginData(connectionName);
		}

		public bool NdaGetCookiesForUrl(string connectionName, string url)
		{
			return NdaHandler.Instance.GetCookiesForUrl(connectionName, url);
		}

		public ILoginUi GetLoginUi(Connection connection)
		{
			// Creates a fresh login screen titled with the connection name on every call.
			return new LoginScreen() {Title = connection.Name};
		}

		public CanvasWindowId CreateNewShellWindow()
		{
			return(CanvasWindowId) UI.Thread.Run((a, b) =>
			{
				using (new Footprint<Ambits.Runtime>())
				{
					// Created synchronously on the UI thread. The returned id is that of
					// LastUsedShellWindow right after Create.
					ShellWindow.Create(true, false);
					return ShellWindow.LastUsedShellWindow.CanvasWindowId;
				}
			});
		}

		public void SetBusyCursor(bool b)
		{
			UI.Thread.Run((a, c) =>
			{
				// Sets an application-wide cursor override, and false removes the override.
				if (b)
				{
					Mouse.OverrideCursor = Cursors.AppStarting;
				}
				else
				{
					Mouse.OverrideCursor = null;
				}
			});
		}

		public void ShowPreloadingWindow(string loadingData)
		{
			// The increment happens on the caller's thread before the task is queued, so any later
			// Show or Hide invalidates this request.
			int generation = System.Threading.Interlocked.Increment(ref _preloadingGeneration);
			UI.Thread.BeginRun((a, b) =>
			{
				// Do Not create new PreloadingScreen when we already have a ShellWindow
				if (ShellWindow.LastUsedShellWindow == null && generation == _preloadingGeneration)
				{
					_loadingPoup = new PreloadingAnimationWindow();
					_loadingPoup.SetText(loadingData);
					_loadingPoup.Show();
				}
			}, 2000, "Delay open preloading window");
		}

		public void HidePreloadingWindow()
		{
			UI.Thread.Run((a, b) =>
			{
				// Invalidates any pending delayed show, so no window is created after this call.
				System.Threading.Interlocked.Increment(ref _preloadingGeneration);
				// Closes and forgets the window, so repeated hides are no-ops.
				if (_loadingPoup != null)
				{
					_loadingPoup.Close();
					_loadingPoup = null;
				}
			});
		}

		#endregion
	}
}
