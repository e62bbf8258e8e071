using System;

namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
	/// <summary>
	/// Represents a suspended Selection.
	/// </summary>
	internal class SuspendableSelection : ISuspendableSelection
	{
		/// <summary>
		/// A counter rather than a flag, so nested suspensions only allow selection again after the
		/// outermost one ends.
		/// </summary>
		private int _suspendSelectionCounter = 0;

		/// <summary>
		/// Suspends the selection
		/// </summary>
		public void SuspendSelection()
		{
			// not thread safe or needed
			_suspendSelectionCounter++;
		}

		/// <summary>
		/// Allows selction
		/// </summary>
		public void AllowSelection()
		{
			if (_suspendSelectionCounter > 0)
			{
				_suspendSelectionCounter--;
			}
			else
			{
				// More AllowSelection calls than SuspendSelection calls would hide a pairing
				// error, so this throws instead of clamping at zero.
				throw new System.ApplicationException("SuspendSelection underflow");
			}            
		}

		/// <summary>
		/// read property describing if the selection is currently suspended
		/// </summary>
		public bool IsSuspended
		{
			get { return _suspendSelectionCounter > 0; }
		}
	}
}
