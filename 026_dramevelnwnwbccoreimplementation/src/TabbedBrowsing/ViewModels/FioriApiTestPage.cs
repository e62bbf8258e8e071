/*
 * Provides helpers for a page that tests API calls: a refresh command that is enabled only while
 * active and bound to a view model, and runs that view model's DoRefresh on the application
 * dispatcher, plus two plain data items whose ToString supplies the text a list shows.
 */
using System;
using System.Windows;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    public class RefreshCommand : CommandModel
    {
        private readonly FioriApiTestViewModel _viewModel;

        public RefreshCommand(FioriApiTestViewModel viewModel)
        {
            _viewModel = viewModel;
        }

        /// <summary>
        /// Both branches mark the query handled, so the routed CanExecute query stops here; a null
        /// view model disables the command.
        /// </summary>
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

            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            using (new Footprint())
            {
                // Dispatcher.Invoke is synchronous, so DoRefresh runs on the UI thread and the
                // Footprint scope closes only after it returns.
                App.Current.Dispatcher.Invoke(() =>
                {
                    _viewModel.DoRefresh();
                });
            }
        }
    }

    public class ApiFunctionItem
    {
        private string _id;
        private string _name;
        private string _script;

        public ApiFunctionItem(string id, string name, string script)
        {
            _id = id;
            _name = name;
            _script = script;
        }
        
        public string Id
        {
            get => _id;
            set => _id = value;
        }

        public string Name
        {
            get => _name;
            set => _name = value;
        }

        public string Script
        {
            get => _script;
            set => _script = value;
        }

        /// <summary>
        /// Controls that show the item without a template display its name.
        /// </summary>
        public override string ToString() => _name;
    }

    public class ApplicationItem
    {
        public ApplicationItem(string key)
        {
            Key = key;
        }
        
        public string Key { get; set; }
        
        public string Title { get; set; }

        public string SemanticObject { get; set; }

        public string Action { get; set; }

        public string AppType { get; set; }

        public string Destination { get; set; }

        /// <summary>
        /// Falls back to Key when Title.IsSet() is false, so an item built as new
        /// ApplicationItem("K1") with no title shows "K1".
        /// </summary>
        public override string ToString()
        {
            return Title.IsSet() ? Title : Key;
        }
    }
}
