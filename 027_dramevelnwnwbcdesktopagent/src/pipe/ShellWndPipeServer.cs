using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Threading;
using dramevel.nw.nwbc.desktopagent.commands;
using static dramevel.nw.nwbc.util.win32.Native;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using Microsoft.Win32.SafeHandles;
using System.Diagnostics;

using dramevel.nw.nwbc.util.io;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.desktopagent.pipe
{
	/// <summary>
	/// Owns one pipe instance with a unique name for commands from the agent to this shell, served
	/// by a single reader thread.
	/// </summary>
	public class ShellWndPipeServer : PipeBase
	{
		private Thread		_readerThread;

		private static SafeFileHandle CreateNamedPipeRestrictedW(string lpName) => NamedPipeInterop.CreateNamedPipe(lpName, 1);

		public delegate void NdaCmdReceivedHandler(NdaCmd msg);
		public event NdaCmdReceivedHandler NdaCmdReceived;

		private void FireNdaCmdReceived(NdaCmd msg)
		{
			if (this.NdaCmdReceived != null)
			{
				this.NdaCmdReceived(msg);
			}
		}

		public virtual void CreatePipe(string strPrefix)
		{
			Config.SetGlobalXML_NS("NwbcDA");

			// NDA case: appliaction --> NDA
			if (IsPipeOpen())
			{
				Trace.Assert(_hPipe.IsInvalid == false);
				// close pipe before create another one
				ClosePipe();
			}
			// A GUID is added after the process id, so every call produces a new name. For
			// example, prefix "S" in process 12 gives \\.\pipe\S-12-{guid}, with literal braces
			// around the GUID.
			_PipeName = String.Format("\\\\.\\pipe\\{0}-{1}-{{{2}}}",  strPrefix, Process.GetCurrentProcess().Id, System.Guid.NewGuid());

			_hPipe = CreateNamedPipeRestrictedW(_PipeName);
			Int32 lastErr = Marshal.GetLastWin32Error();
			if (_hPipe.IsInvalid)
			{
				string msg = String.Format("Could not create pipe {0} with error {1}", _PipeName, lastErr);
				throw new Win32Exception(lastErr, msg);
			}
		}

	
		/// <summary>
		/// Must run after CreatePipe. If false is passed, the caller's thread blocks until the pipe
		/// breaks.
		/// </summary>
		public virtual void WaitForClientMessages(bool bInNewThread)
		{
			if (!IsPipeOpen())
			{
				Log.Error("WaitForClientMessages: pipe already closed, cannot wait for messages");
				return;
			}

			if (bInNewThread)
			{
				// create another thread, somone else is already running the Main application loop
				_readerThread = new Thread(this.ServerPipeThreadProc);
				_readerThread.Start();
				_readerThread.Name = "NDA Pipe reader";
				Log.Debug("Created new thread ", _readerThread.Name);
			}
			else
			{
				// use current thread (is supposed to call Application.Run())
				ServerPipeThreadProc();
			}
		}

		/**
		 * Message processing within the pipe
		 */

		protected virtual PipeAnswer OnAnswerMessage(PipeMessage msgParam)
		{			
			return null;
		}

		/// <summary>
		/// Event T_PIPE_EVENTFUNC_1 onMessageReceived
		/// </summary>
		/// <remarks>
		/// This event receives a pipe message and the answer prepared for it.
		/// The extending class must handle the implementation of onMessageReceived.
		/// </remarks>
		protected virtual void OnMessageReceived(PipeMessage msg, ref PipeAnswer answer)
		{
			msg.TraceVerbose("Received msg");

			NdaCmd cmd = msg as NdaCmd;
			if (cmd != null)
			{
				// Parse the XML string.
				cmd.Parse();
				Log.Verbose("Message received: " + cmd.GetCmdName());
				// Tell all listeners about the message
				this.FireNdaCmdReceived(cmd);
			}
		}

		/// <summary>
		/// Event T_PIPE_EVENT_INT onPipeBroken
		/// </summary>
		/// <remarks>
		/// This event receives an integer parameter contining a win32 error code.
		/// It receives the information, that the
		/// pipe is broken and was disconnected hard e.g. from client side. The
		/// implementation of onPipeBroken is optional. 
		/// </remarks>
		protected virtual void OnPipeBroken(Int32 win32ErrorCode)
		{
			Log.Debug("Pipe broken with error code " + win32ErrorCode);
		}

		/// <summary>
		/// Event T_PIPE_EVENT_PIPEMSG onMessageCreated
		/// </summary>
		/// <remarks>
		/// With this event it is possible to use a special pipe message
		/// instance, base objects will use. 
		/// The extending class can implement the onMessageCreated event to
		/// replace the default instance by a special one, which supports
		/// message parameters. All methods or events using a received message
		/// will then have the special message available.
		/// </remarks>
		protected virtual PipeMessage CreateNewMessage()
		{
			return new NdaCmd();
		}

		/// <summary>
		/// Event T_PIPE_EVENTFUNC_3 onSendAnswer
		/// </summary>
		/// <remarks>
		/// The event is only to implement if asynchronous answers are desired
		/// by the user application. With it a special pipe message answer can
		/// be sent to the client after it sent a pipe message command.
		/// </remarks>
		protected virtual void SendAnswer(PipeAnswer answer, ref PipeMessage msg)
		{
			// Setting WasAnswered keeps the reader loop from writing a second answer for the same
			// message.
			base.WriteMessage(answer);
			msg.WasAnswered = true;
		}

		private void ServerPipeThreadProc()
		{
			SafeFileHandle pipeHandle = base.Handle;
			try
			{
				bool fSuccess = false;
				Int32 lastErr = 0;
				Log.Debug("Waiting for client to connect");
				// The loop below reads even when the connect failed, so that read fails and ends
				// the thread through the catch block.
				if (NamedPipeInterop.ConnectNamedPipe(pipeHandle, IntPtr.Zero))
				{
					fSuccess = true;
				}
				else
				{
					// get the error code
					lastErr = Marshal.GetLastWin32Error();

					// The client could have connected between the call to 
					// CreateNamedPipe and ConnectNamedPipe. In this situation, 
					// there is no error and the function will return zero. 
					// GetLastError will return LastError ERROR_PIPE_CONNECTED. 

					fSuccess = (lastErr == LastError.ERROR_PIPE_CONNECTED);
				}
				Log.Debug("ConnectNamedPipe returned ", fSuccess, ", lastErr=", lastErr);



				while (true)
				{
					PipeMessage x = CreateNewMessage();
					ReadMessage(x);
					using (new Footprint("New message received"))
					{
						PipeAnswer answer = OnAnswerMessage(x);
						if (answer != null)
						{
							SendAnswer(answer, ref x);
						}
						OnMessageReceived(x, ref answer);
						// This covers an answer that was set or replaced in OnMessageReceived; an
						// answer already written from OnAnswerMessage is not sent again.
						if (!x.WasAnswered && answer != null)
						{
							SendAnswer(answer, ref x);
						}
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
					if (_hPipe.IsClosed == false)
					{
						// in case of desktop agent shutdown control center sends a closeAll command
						// so the command happens before the pipe is closed again (client side).
						// in case of shell process closing the process sends a notification itself
						// so the notification happens before the pipe is closed again (client side).
						this.OnPipeBroken(((Win32Exception)e).NativeErrorCode);
					}
					else
					{
						Log.Debug("Broken pipe was caused by closing of handle during shutdown");
					}
				}
				else
				{
					// any other exception (read error)
					Log.LogException(e, "ending ServerPipeThreadProc due to this exception");
				}
			}

			if (!pipeHandle.IsInvalid  &&  !pipeHandle.IsClosed)
			{
				NamedPipeInterop.FlushFileBuffers(pipeHandle);
				NamedPipeInterop.DisconnectNamedPipe(pipeHandle);
			}
			Log.Debug("Pipe thread finished");
		}

		public void SendAnswer(PipeAnswer answer)
		{
			base.WriteMessage(answer);
		}
	}
}
