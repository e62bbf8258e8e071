/*
 * A base for command models that act on a view model, which is kept in _viewModel for subclasses.
 */
namespace dramevel.nw.nwbc.core.implementation.MVVM
{
    public abstract class ViewCommandModel : CommandModel
    {
        /// <summary>view model reference</summary>
        protected ViewModel _viewModel;

        protected ViewCommandModel(ViewModel viewmodel, string description)
            : base(description)
        {
            _viewModel = viewmodel;
        }
    }
}
