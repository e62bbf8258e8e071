/*
 * Holds the values that a move-item dialog binds to: the item's name, the chosen parent folder and
 * the folders to choose from. Changes are raised through PropertyChanged so bound controls
 * refresh. The name label gets its translated text right after the XAML components are created.
 */
using System.Collections.ObjectModel;
using System.Windows.Controls;
using System.ComponentModel;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.ui.dialogs
{
	/// <summary>
	/// Interaction logic for MoveWorkspaceitemCanvas.xaml
	/// </summary>
	public partial class MoveWorkspaceitemCanvas : UserControl, INotifyPropertyChanged
	{
		private string _name;
		private WorkspaceNode _parentFolder;
		private ObservableCollection<WorkspaceNode> _workspaceFolders = new ObservableCollection<WorkspaceNode>();

		public MoveWorkspaceitemCanvas()
		{
			this.InitializeComponent();
			this.TranslateTexts();
		}

		void TranslateTexts()
		{
			using (Footprint f = new Footprint())
			{
				this._nameLabel.Content = Translation.Get(NwbcTextID.SH_EDIT_FAVORITE_NAME);
			}
		}

		public ObservableCollection<WorkspaceNode> WorkspaceFolders
		{
			get { return this._workspaceFolders; }
			// Replacing the collection raises no change notification; bound views follow added or
			// removed folders only through ObservableCollection events.
			set { this._workspaceFolders = value; }
		}

		public string ItemName
		{
			get { return _name; }
			set
			{
				_name = value;
				OnPropertyChanged("ItemName");
			}
		}

		public WorkspaceNode ParentFolder
		{
			get { return _parentFolder; }
			set 
			{
				// Unlike ItemName, which notifies on every set, assigning the folder that is
				// already set raises no PropertyChanged.
				if (value != this._parentFolder)
				{
					this._parentFolder = value;
					OnPropertyChanged("ParentFolder");
				}
			}
		}

        public event PropertyChangedEventHandler PropertyChanged;
        protected void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
	}
}
