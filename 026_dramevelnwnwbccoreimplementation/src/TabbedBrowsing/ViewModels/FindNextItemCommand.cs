/*
 * Routes a find-next request to a FindViewModel, which searches forward in the current tab's
 * browser canvas.
 */
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.MVVM;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
	{
	public class FindNextItemCommand : CommandModel
		{
		private readonly FindViewModel _viewModel;

		public FindNextItemCommand(FindViewModel viewModel, string description)
			: base(description)
			{
			_viewModel = viewModel;
			}

		public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
			{
			if (IsActive && _viewModel != null)
				{
				e.CanExecute = true;
				}
			else
				{
				e.CanExecute = false;
				}
			// Marking the query handled stops later handlers on the route from answering
			// CanExecute, so this answer stands even when it is false.
			e.Handled = true;
			}

		public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
			{
			_viewModel.TriggerFind(true);
			}
		}
	}
