using System;
using dramevel.nw.nwbc.core.implementation.MVVM;

namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
	/// <summary>
	/// Represents a suspend of the selections.
	/// Usage:
	/// using (new SuspendSelection(anInstanceOfSuspendableSelection, aViewModel))
	/// {
	///   ... do any suspended stuff.
	/// }
    /// This will take care of automatically re-allowing the selection-
	/// </summary>
	internal class SuspendSelection : IDisposable
	{
		/// <summary>
		/// Suspension and command deactivation happen together in the constructor and are undone
		/// together in Dispose; every instance must be disposed exactly once.
		/// </summary>
		private ISuspendableSelection _selectionSuspendable;
		private ViewModel _model;


		/// <summary>
		/// Constructor of the suspend selectionwhich automatically suspends the selection
		/// </summary>
		public SuspendSelection(ISuspendableSelection navigationSuspendable, ViewModel model)
		{
			_selectionSuspendable = navigationSuspendable;
			_selectionSuspendable.SuspendSelection();
			_model = model;
			_model.DeactivateCommands();
		}

		/// <summary>
		/// Implements IDispose which allows this class to be used in the usage pattern above-
		/// </summary>
		public void Dispose()
		{
			_selectionSuspendable.AllowSelection();
			_model.ActivateCommands();
			// The references are cleared, so a second Dispose throws NullReferenceException
			// instead of unbalancing the counter.
			_model = null;
			_selectionSuspendable = null;
		}
	}
}
