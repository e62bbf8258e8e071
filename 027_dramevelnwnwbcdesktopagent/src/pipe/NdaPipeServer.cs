using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using dramevel.nw.nwbc.desktopagent.commands;
using dramevel.nw.nwbc.desktopagent.shell;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.pipelib.NamedPipes.Utils;
using dramevel.nw.nwbc.util.trace;
using static dramevel.nw.nwbc.util.win32.Native;
using Microsoft.Win32.SafeHandles;

namespace dramevel.nw.nwbc.desktopagent.pipe
{
	/// <summary>
	/// Accepts shell processes on one pipe name per agent process and keeps one handler per
	/// connected pipe instance, each with its own reader thread. Outgoing commands go through the
	/// handler's client, not through the accepting pipe.
	/// </summary>
	public class NdaPipeServer : NdaPipeBase
	{
		private NdaPipeHandlerCollection _pipeHandler;

		private static SafeFileHandle CreateNamedPipeMaxInstancesRestrictedW(string lpName) => NamedPipeInterop.CreateNamedPipe(lpName, NamedPipeInterop.PIPE_UNLIMITED_INSTANCES);

		public delegate void ShellCmdReceivedHandler(ShellCmd msg);
		public event ShellCmdReceivedHandler ShellCmdReceived;

		private void FireShellCmdReceived(ShellCmd msg)
		{
			if (this.ShellCmdReceived != null)
			{
				this.ShellCmdReceived(msg);
			}
		}

		public delegate void EventAnsweredHandler(ShellCmd msg, ref EncodedParameterMap encodedParamMap);
		public event EventAnsweredHandler EventAnswered;

		private void FireEventAnswered(ShellCmd msg, ref EncodedParameterMap encodedParamMap)
		{
			if (this.EventAnswered != null)
			{
				this.EventAnswered(msg, ref encodedParamMap);
			}
		}

		public delegate void PipeClosedHandler(NdaPipeHandler handler);
		public event PipeClosedHandler PipeClosed;

		private void FirePipeBroken(NdaPipeHandler handler)
		{
			if (this.PipeClosed != null)
			{
				this.PipeClosed(handler);
			}
		}

		public delegate void TraceTextHandler(string traceText);
		public event TraceTextHandler TraceChanged;

		private void FireTraceChanged(string traceText)
		{
			if (this.TraceChanged != null)
			{
				this.TraceChanged(traceText);
			}
		}

		public NdaPipeServer()
		{

		}

		public event EventHandler PipeInitialized;
		protected virtual void OnPipeInitialized()
		{
			if (PipeInitialized != null)
			{
				PipeInitialized(this, EventArgs.Empty);
			}
		}

		public void VerboseTrace(string text)
		{
			Log.Verbose(text);
			FireTraceChanged(text);
		}

		public virtual void CreatePipe(string strPrefix)
		{
			Config.SetGlobalXML_NS("NwbcDA");
			_pipeHandler = new NdaPipeHandlerCollection();

			// The process id makes the name unique per agent, e.g. prefix "NDA" in process 4711
			// gives \\.\pipe\NDA-4711. Every instance of the loop below reuses this same name.
			_PipeName = String.Format("\\\\.\\pipe\\{0}-{1}", strPrefix, Process.GetCurrentProcess().Id);

			// Runs infinitly and accepts more than one client
			// Creates a new thread for each client connected
			Int32 i = 1;
			// Never returns except by the exception below, so the caller must run this on a thread
			// it can give up. Each pass creates one more pipe instance and blocks until a client
			// takes it.
			while (true)
			{
				VerboseTrace("ControlCenterPipeServer: Main thread awaiting client connection on " + _PipeName);
				// Paces the loop so a run of failed connects does not spin at full speed.
				Thread.Sleep(100);
				SafeFileHandle hPipe = CreateNamedPipeMaxInstancesRestrictedW(_PipeName);
				
				// Read right after the native call, before any other call can overwrite the
				// thread's last error.
				Int32 lastErr = Marshal.GetLastWin32Error();
				if (hPipe.IsInvalid)
				{
					string msg = String.Format("Could not create pipe {0} with error {1}", _PipeName, lastErr);
					throw new Win32Exception(lastErr, msg);
				}

				VerboseTrace("Pipe with name " + _PipeName + " successfully created");
				VerboseTrace("Waiting for client to connect");

				// Reset so the trace below shows 0 when the connect succeeded at once.
				lastErr = 0;

				bool fConnected;
				if (NamedPipeInterop.ConnectNamedPipe(hPipe, IntPtr.Zero))
				{
					fConnected = true;
				}
				else
				{
					// get the error code
					lastErr = Marshal.GetLastWin32Error();

					// The client could have connected between the call to 
					// CreateNamedPipe and ConnectNamedPipe. In this situation, 
					// there is no error and the function will return zero. 
					// GetLastError will return LastError ERROR_PIPE_CONNECTED. 

					fConnected = (lastErr == LastError.ERROR_PIPE_CONNECTED);
				}

				VerboseTrace("ConnectNamedPipe returned " + fConnected + " lastErr=" + lastErr);

				if (fConnected)
				{
					VerboseTrace("Client connected, creating a processing thread");
					
					// Create a thread for this client.
					NdaPipeHandler pipeHandler = new NdaPipeHandler(hPipe);
					pipeHandler.Client = new NdaPipeClient();
					pipeHandler.Client.TraceChanged += OnTraceChanged;
					// The handler must be in the collection before the reader thread starts,
					// because the first message is looked up there by pipe handle.
					_pipeHandler.Add(pipeHandler);

					// The lambda captures this pass's hPipe, a fresh local each iteration, so each
					// thread reads only its own instance.
					Thread t = new Thread(() => ServerPipeThreadProc(hPipe)); 
					t.Start();

					// The name is set after Start, so the thread may run briefly without it.
					t.Name = "Pipe reader " + i;
					VerboseTrace("Created new thread " + t.Name);

					++i;
				}
				else
				{
					// If he couldn't connect, close handle again and try it again
					hPipe.Dispose();
				}
			}
		}

		/// <summary>
		/// Reads, answers and dispatches messages on one pipe until it breaks or fails. On each
		/// message the answer is written before OnMessageReceived runs, so the shell gets its reply
		/// before any side effects take place.
		/// </summary>
		private void ServerPipeThreadProc(SafeFileHandle handle)
		{
			SafeFileHandle pipeHandle = handle;
			try
			{
				while (true)
				{
					PipeMessage msg = CreateNewMessage();
					ReadMessage(pipeHandle, msg);
					using (new Footprint("New message received"))
					{
						PipeAnswer answer = OnAnswerMessage(msg);
						if (answer != null)
						{
							SendAnswer(pipeHandle, answer);
						}
						OnMessageReceived(pipeHandle, msg);
					}
				}
			}
			catch (Exception e)
			{
				if (e is Win32Exception
					&& ((Win32Exception)e).NativeErrorCode == LastError.ERROR_BROKEN_PIPE)
				{
					// There is no way to close a synchronous read operation.
					// Closing the handle will result in such an exception
					// -before- the connection handle verification gets called.
					// Solution: Set a flag before!

					// catch the exception which occurs when the client/control center 
					// closes the pipe. Desktop Agent (and a child shell process)
					// shutting down use this way to inform control center about their
					// finishing in case of normal desktop agent shutdown or child shell
					// process closing (last window closed).
					if (!pipeHandle.IsClosed)
					{
						// in case of desktop agent shutdown control center sends a closeAll command
						// so the command happens before the pipe is closed again (client side).
						// in case of shell process closing the process sends a notification itself
						// so the notification happens before the pipe is closed again (client side).
						VerboseTrace("Server pipe is broken because client disconnected (maybe during shutdown)");
						// Removes the handler and raises PipeClosed only when the client went
						// away, not when this side closed the handle.
						OnPipeBroken(pipeHandle, ((Win32Exception)e).NativeErrorCode);
					}
					else
					{
						// In case of the SDK shutdown: the pipe server dispatcher waits for the processing
						// thread of the pipe to end. This must not turn into a deadlock when the ssoshell
						// was not terminated correctly (no close message arrived). Everything is fine, so
						// log only the pipe break but do not invoke the pipe broken method.
						VerboseTrace("Broken pipe was caused by closing of handle during shutdown");
					}
				}
				else
				{
					// any other exception (read error)
					Log.LogException(e, "ending ServerPipeThreadProc due to this exception");
				}
			}

			// A pipe closed by this side is skipped; flushing first lets the client drain pending
			// answers before the disconnect.
			if (!pipeHandle.IsInvalid  &&  !pipeHandle.IsClosed)
			{
				NamedPipeInterop.FlushFileBuffers(pipeHandle);
				NamedPipeInterop.DisconnectNamedPipe(pipeHandle);
			}

			VerboseTrace("Pipe thread finished");
		}

		public void SendAnswer(SafeFileHandle hPipe, PipeAnswer answer)
		{
			WriteMessage(hPipe, answer);
		}

		protected virtual void OnPipeBroken(SafeFileHandle hPipe, Int32 win32ErrorCode)
		{
			VerboseTrace("Pipe broken with code " + win32ErrorCode);

			// This lookup happens before the Contains check. If the handle is no longer in the
			// collection, the handler is whatever the indexer returns, and PipeClosed is still
			// raised with it.
			NdaPipeHandler handler = _pipeHandler[hPipe];

			if (_pipeHandler.Contains(handler))
			{
				handler.Client.TraceChanged -= OnTraceChanged;
				_pipeHandler.Remove(handler);
			}

			FirePipeBroken(handler);
		}

		/// <summary>
		/// Builds the reply for one message. ShellInitialized gets none; otherwise an EventAnswered
		/// listener may supply extra parameters, and without them a plain S_OK answer is sent.
		/// </summary>
		protected PipeAnswer OnAnswerMessage(PipeMessage msgParam)
		{
			PipeAnswer answer = null;
			ShellCmd msg = msgParam as ShellCmd;

			if (msg == null)
			{
				//
				// not handled here
				//	
				return null;
			}
			// Parse also runs again in OnMessageReceived for the same message.
			msg.Parse();
			String cmd = msg.GetCmdName();

			// check if the answer is an exotic answer => otherwise all parameters are transmitted unmodified
			if (cmd == "ShellInitialized")
			{
				// the shell doesn't want any answer, no need to check for additional parameters
				VerboseTrace("ShellWndInitialized arrived, no answer needed.");
				// No reply is written for ShellInitialized, so the shell must not wait for one.
				return null;
			}
			else
			{
				// Starts null; only a listener that assigns it through the ref parameter turns the
				// answer into one with extra parameters.
				EncodedParameterMap encodedParamMap = null;
				this.FireEventAnswered(msg, ref encodedParamMap);
				
				// set additional parameters to answer
				if (encodedParamMap != null)
				{
					answer = new ShellCmdAnswer(cmd, HResult.S_OK, "answer contains extra parameter", encodedParamMap);
				}
			}

			// check if caller (in the event) adds a dedicated answer
			if (answer == null)
			{
				answer = this.GetDefaultAnswer(msg);
			}

			// For every ShellCmd one of the branches above yields an answer, except
			// ShellInitialized, which returns earlier.
			Trace.Assert(answer != null || msg.WasAnswered);
			return answer;
		}

		private PipeAnswer GetDefaultAnswer(ShellCmd cmd)
		{
			return new ShellCmdAnswer(cmd.GetCmdName(), HResult.S_OK, "shell command arrived");
		}

		public void TraceMsgParams(PipeMessage msgParam, String prefix)
		{
			byte[] bytes = msgParam.ToArray();
			// The message bytes are taken as UTF-16 text; a different encoding on the sender's
			// side would show up garbled in the trace only.
			String text = System.Text.Encoding.Unicode.GetString(bytes);
			
			String traceText = prefix + "[" + msgParam.Length + " bytes]:\n";
			traceText += "------\n";
			traceText += text + "\n";
			traceText += "------";
			this.FireTraceChanged(traceText);
		}

		protected void OnMessageReceived(SafeFileHandle hPipe, PipeMessage msgParam)
		{
			msgParam.TraceVerbose("Received msg");
			TraceMsgParams(msgParam, "Received msg");
			ShellCmd msg = msgParam as ShellCmd;

			if (msg != null)
			{
				// Parse the XML string.
				msg.Parse();
				VerboseTrace("Message received: " + msg.GetCmdName());
				String cmdName = msg.GetCmdName();
				if (cmdName == "ShellInitialized")
				{
					String sPipeName;
					msg.GetParameterValue("pipeName", out sPipeName);

					// Opens the reverse channel to the shell's own pipe. Every later Send...
					// method needs this client, so commands only reach shells that have sent
					// ShellInitialized.
					_pipeHandler[hPipe].Client.OpenPipe(sPipeName);					
				}
				if (cmdName == "ShellWndCreated")
				{
					IntPtr wndHandle;
					msg.GetParameterValue("wndHandle", out wndHandle);

					// Window handles recorded here are what ConnectedTo matches in the Send...
					// methods; a window the shell never reported cannot be targeted.
					_pipeHandler[hPipe].AddWndHandle(wndHandle);
				}
				if (cmdName == "ShellWndSetConnectionName")
				{
					IntPtr wndHandle;
					msg.GetParameterValue("wndHandle", out wndHandle);

					String connectionName;
					msg.GetParameterValue("connectionName", out connectionName);

					// The wndHandle is read but not used, so the name applies to the whole
					// handler, and the last one set wins.
					_pipeHandler[hPipe].ConnectionName = connectionName;
				}
				if (cmdName == "ShellWndClosed")
				{
					IntPtr wndHandle;
					msg.GetParameterValue("wndHandle", out wndHandle);
					// Tracing from this client is detached at the first closed window, even if the
					// shell still has other windows.
					_pipeHandler[hPipe].Client.TraceChanged -= OnTraceChanged;
					_pipeHandler[hPipe].RemoveWndHandle(wndHandle);
				}
				if (cmdName == "UrlHandlerHandleShortcut")
				{
					IntPtr wndHandle;
					msg.GetParameterValue("wndHandle", out wndHandle);

					string argument;
					msg.GetParameterValue("argument", out argument);

					int type;
					msg.GetParameterValue("type", out type);

					// Sends the shortcut back to whichever shell owns wndHandle, which may be a
					// different process from the sender.
					SendHandleShortcutCmd(wndHandle, argument, type);
				}
				// Tell all listeners about the message
				this.FireShellCmdReceived(msg);
			}
		}

		/// <summary>
		/// Sends to every connected handler in collection order; a SendMsg that throws stops the
		/// rest.
		/// </summary>
		public void SendCloseAllCmd()
		{
			using (new Footprint())
			{
				foreach (NdaPipeHandler pH in _pipeHandler)
				{
					NdaCloseAllCommand cmd = new NdaCloseAllCommand();
					pH.Client.SendMsg(cmd);
					VerboseTrace("Send Close All Command to " + pH.Client.Name);
				}
			}
		}

		public void SendCloseAllCmd(String connectionName)
		{
			using (new Footprint())
			{
				foreach (NdaPipeHandler pH in _pipeHandler)
				{
					if (pH.ConnectionName == connectionName)
					{
						VerboseTrace("handler contains correct connectionName => Send Close All Command");
						NdaCloseAllCommand cmd = new NdaCloseAllCommand();
						pH.Client.SendMsg(cmd);
						VerboseTrace("Send Close All Command to " + pH.Client.Name);
						// Only the first handler with this name is closed, even if several share
						// it.
						return;
					}
				}
			}
		}

		/// <summary>
		/// All per-window Send... methods below target only the first handler owning the window; if
		/// none owns it, nothing is sent and no error is raised.
		/// </summary>
		public void SendCloseWndCmd(IntPtr wndHandle)
		{
			using (new Footprint())
			{
				
				foreach (NdaPipeHandler pH in _pipeHandler)
				{
					if (pH.ConnectedTo(wndHandle))
					{
						VerboseTrace("handler is connected against wndHandle(" + wndHandle + ")  => Send Close Wnd Command");
						NdaCloseWndCommand cmd = new NdaCloseWndCommand(wndHandle);
						pH.Client.SendMsg(cmd);
						return;
					}
				}
			}
		}
		
		public void SendActivateWndCmd(IntPtr wndHandle)
		{
			using (new Footprint())
			{
				
				foreach (NdaPipeHandler pH in _pipeHandler)
				{
					if (pH.ConnectedTo(wndHandle))
					{
						VerboseTrace("handler is connected against wndHandle(" + wndHandle + ")  => Send Activate Wnd Command");
						NdaActivateWndCommand cmd = new NdaActivateWndCommand(wndHandle);
						pH.Client.SendMsg(cmd);
						return;
					}
				}
			}
		}

		public void SendAddNewTabCmd(IntPtr wndHandle)
		{
			using (new Footprint())
			{

				foreach (NdaPipeHandler pH in _pipeHandler)
				{
					if (pH.ConnectedTo(wndHandle))
					{
						VerboseTrace("handler is connected against wndHandle(" + wndHandle + ")  => Send Add New Tab Command");
						NdaAddNewTabCommand cmd = new NdaAddNewTabCommand(wndHandle);
						pH.Client.SendMsg(cmd);
						return;
					}
				}
			}
		}

		public void SendHandleShortcutCmd(IntPtr wndHandle, String argument, int type)
		{
			using (new Footprint())
			{

				foreach (NdaPipeHandler pH in _pipeHandler)
				{
					if (pH.ConnectedTo(wndHandle))
					{
						VerboseTrace("handler is connected against wndHandle(" + wndHandle + ")  => Send handle shortcut Command");
						// The int is cast without range check, so an unknown value passes through
						// as an undefined ArgumentType.
						NdaHandleShortcutCommand cmd = new NdaHandleShortcutCommand(wndHandle, argument, (dramevel.nw.nwbc.remoting.implementation.ArgumentType)type);
						pH.Client.SendMsg(cmd);
						return;
					}
				}
			}
		}

		public void SendRefreshTaskbarJumplistCmd(IntPtr wndHandle)
		{
			using (new Footprint())
			{

				foreach (NdaPipeHandler pH in _pipeHandler)
				{
					if (pH.ConnectedTo(wndHandle))
					{
						VerboseTrace("handler is connected against wndHandle(" + wndHandle + ")  => Send refresh taskbar jumplist Command");
						NdaRefreshTaskbarJumplistCommand cmd = new NdaRefreshTaskbarJumplistCommand(wndHandle);
						pH.Client.SendMsg(cmd);
						return;
					}
				}
			}
		}

		public void SendSelectTabCmd(IntPtr wndHandle, String tabId)
		{
			using (new Footprint())
			{

				foreach (NdaPipeHandler pH in _pipeHandler)
				{
					if (pH.ConnectedTo(wndHandle))
					{
						VerboseTrace("handler is connected against wndHandle(" + wndHandle + ")  => Send Select Tab Command");
						NdaSelectTabCommand cmd = new NdaSelectTabCommand(wndHandle, tabId);
						pH.Client.SendMsg(cmd);
						return;
					}
				}
			}
		}

		public void SendCloseTabCmd(IntPtr wndHandle, String tabId)
		{
			using (new Footprint())
			{

				foreach (NdaPipeHandler pH in _pipeHandler)
				{
					if (pH.ConnectedTo(wndHandle))
					{
						VerboseTrace("handler is connected against wndHandle(" + wndHandle + ")  => Send Close Tab Command");
						NdaCloseTabCommand cmd = new NdaCloseTabCommand(wndHandle, tabId);
						pH.Client.SendMsg(cmd);
						return;
					}
				}
			}
		}

		public void SendGuiConnectionCreated(IntPtr wndHandle, DialogResult result, bool landscapeModified, String description, String appserver, String instanceNumber, String sysId, String router)
		{
			using (new Footprint())
			{

				foreach (NdaPipeHandler pH in _pipeHandler)
				{
					if (pH.ConnectedTo(wndHandle))
					{
						VerboseTrace("handler is connected against wndHandle(" + wndHandle + ")  => Send Gui Connection Created");
						// Any result other than OK, including Cancel or None, is sent as not
						// clicked.
						bool okClicked = (DialogResult.OK == result);
						NdaConnectionEntryCreated cmd = new NdaConnectionEntryCreated(okClicked, landscapeModified, description, appserver, instanceNumber, sysId, router);
						pH.Client.SendMsg(cmd);
						return;
					}
				}
			}
		}

		///
		/// <summary>
		/// during connection init the text is also available via the sapshci module
		/// sapshci calls directly into ssoshell (without going over pagentcommhandler)
		/// however sapshci only logs text if it created the pipe. this is not the case
		/// during connection init !
		/// </summary>
		private void OnTraceChanged(string tracetext)
		{
			this.FireTraceChanged(tracetext);
		}

		//
		// factory method to create a specialized message
		// this is only needed to derrive from class NdaPipeServer and overwrite this method
		// instead of the event OnMessageReceived() later
		//
		protected virtual PipeMessage CreateNewMessage()
		{
			return new ShellCmd();
		}
	}
}
