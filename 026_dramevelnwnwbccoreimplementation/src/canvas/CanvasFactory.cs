using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
	/// <summary>
	/// This abstract class provides a mechanism for creating concrete canvas instances.
	/// Implementations are free to define the type, number or semantics of the arguments to 
	/// this the <code>create()</code> method. The <code>create()</code> method is responsible
	/// for creating a new instance of an implementation.
	/// </summary>
	public abstract class CanvasFactory
	{
		/// <summary>
		/// Creates a new instance of an implementation.
		/// </summary>
		/// <param name="canvasContainer">The <code>CanvasContainerBase</code> where 
		/// implementation will be added.</param>
		/// <param name="type">The type of implementation to create.</param>
		/// <param name="canvasCallback">The callback to notify when the implementation 
		/// finishing initializing.</param>
		/// <returns>A new instance of an implementation.</returns>
		public abstract Canvas Create(CanvasContainerBase canvasContainer, CanvasType type,
			ICanvasCallback canvasCallback);

		/// <summary>
		/// Checks if a canvas implementation must be async disposed.
		/// </summary>
		/// <param name="currentCanvas">the current canvas</param>
		/// <param name="currentType">current canvas app type</param>
		/// <param name="newType">new canvas type</param>
		/// <returns>Whether async disposal is needed.</returns>
		public abstract bool NeedsAsyncDispose(Canvas currentCanvas, CanvasAppType currentType, CanvasType newType);
	}
}
