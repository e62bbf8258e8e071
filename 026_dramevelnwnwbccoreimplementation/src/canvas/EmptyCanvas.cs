/*
 * A canvas that shows nothing. Creation yields no object, its handle is zero and its content is
 * the text "<EMPTY>". Navigating finishes at once by raising ScreenComplete, and disposing only
 * marks it destroyed. EmptyCanvasFactory builds it and never asks for an asynchronous dispose. The
 * lifecycle and session hooks do nothing beyond opening a trace footprint.
 */
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace;
using System;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
	internal class EmptyCanvas : Canvas
	{
		public class EmptyCanvasFactory : CanvasFactory
		{
			public override Canvas Create(CanvasContainerBase canvasContainer, CanvasType type, ICanvasCallback canvasCallback)
			{
				using (new Footprint<Ambits.Canvas>())
				{
					return new EmptyCanvas(canvasContainer, canvasCallback);
				}
			}

			/// <summary>
			/// Disposal has nothing to wait on, so replacing an EmptyCanvas never needs the
			/// asynchronous path, whatever the types are.
			/// </summary>
			public override bool NeedsAsyncDispose(Canvas currentCanvas, CanvasAppType currentType, CanvasType newType)
			{
				return false;
			}
		}

		private EmptyCanvas(ICanvasContainer canvasContainer, ICanvasCallback canvasCallback)
			: base(canvasContainer, canvasCallback)
		{
			using (new Footprint<Ambits.Canvas>())
			{
			}
		}

		public override object Create()
		{
			using (new Footprint<Ambits.Canvas>())
			{
				return null;
			}
		}

		public override void Initialize()
		{
			using (new Footprint<Ambits.Canvas>())
			{
			}
		}

		/// <summary>
		/// No resources are held, so disposing only sets the base DisposeState to Destroyed.
		/// </summary>
		public override void Dispose()
		{
			using (new Footprint<Ambits.Canvas>())
			{
				base.DisposeState = DisposeStateType.Destroyed;
			}
		}

		public override string CurrentUrl => "";

		public override string CurrentTitle => "";

		public override event EventHandler ScreenComplete;

		/// <summary>
		/// toUrl and context are ignored. ScreenComplete is raised synchronously, with null event
		/// args, so code waiting for the navigation goes on at once. Without subscribers nothing
		/// happens.
		/// </summary>
		public override void AsyncNavigate(string toUrl, NavigationContext context)
		{
			using (new Footprint<Ambits.Canvas>())
			{
				if (this.ScreenComplete != null)
				{
					Log.Debug("Fire ScreenComplete");
					this.ScreenComplete(this, null);
				}
			}
		}

		public override IntPtr GetCanvasHandle()
		{
			return IntPtr.Zero;
		}

		public override string GetContent()
		{
			return "<EMPTY>";
		}

		public override string GetFileExtension()
		{
			return ".txt";
		}

		public override void OnCreateSessionContext()
		{
			using (new Footprint<Ambits.Canvas>())
			{
			}
		}

		public override void OnDisposeSessionContext(bool suspend)
		{
			using (new Footprint<Ambits.Canvas>())
			{
			}
		}

		public override void OnHelp()
		{
			using (new Footprint<Ambits.Canvas>())
			{
			}
		}

		public override void OnPersonalizeWorkArea()
		{
			using (new Footprint<Ambits.Canvas>())
			{
			}
		}

		public override void Refresh()
		{
			using (new Footprint<Ambits.Canvas>())
			{
			}
		}

		/// <summary>
		/// Callers reading ActiveX on this canvas get a NotSupportedException. The script methods
		/// below do nothing and return null instead of throwing.
		/// </summary>
		public override object ActiveX
		{
			get
			{
				throw new NotSupportedException();
			}
		}

		public override void ExecScript(string script)
		{
		}

		public override object ExecScript(object callbackObj, string callbackMethod, object[] args)
		{
			return null;
		}

		public override object GetScriptObject()
		{
			return null;
		}
	}
}
