/*
 * Maps settings-dialog changes of side-panel configuration services onto the shared
 * SidePanelViewModel. It then raises PanelConfigurationChanged so that SidepanelContainer can
 * reload, reset or close the panel. A deletion removes the matching local panel. Renames and Name
 * or Url property changes update the panel, adding a new local panel when none has that GUID.
 */
namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
	using dramevel.nw.nwbc.config;
	using dramevel.nw.nwbc.config.ServiceLandscape;
	using dramevel.nw.nwbc.core.implementation.SettingsDialog;
	using dramevel.nw.nwbc.translation;
	using System;
	using System.Windows;

	/// <summary>
	/// Carries the affected panel and whether its content must be reloaded; the listener sets
	/// NeedReload to true only for a URL change.
	/// </summary>
	internal class PanelConfigurationChangedArgs : EventArgs
	{
		public bool NeedReload;
		public SidePanelModel Model;

		public PanelConfigurationChangedArgs(bool needReload, SidePanelModel model)
		{
			NeedReload = needReload;
			Model = model;
		}
	}

	/// <summary>
	/// This listener gets informed if a change has been made on the settings
	/// dialog to side panels and refresh accordingly.
	/// </summary>
	internal class SidepanelUrlListener : ConfigListener
	{
		private SidePanelViewModel _viewmodel;

        internal event EventHandler PanelConfigurationChanged;

		internal void InvokePanelConfigurationChanged(EventArgs e)
		{
			EventHandler eventHandler = this.PanelConfigurationChanged;
			if (eventHandler != null)
			{
				eventHandler(this, e);
			}
		}


		public SidepanelUrlListener(SidePanelViewModel viewmodel)
		{
			_viewmodel = viewmodel;
		}

		/// <summary>
		/// Only deletions of side-panel services are handled. The event carries NeedReload false
		/// because the panel has already been removed.
		/// </summary>
		protected override void EvServiceDeleted(ConfigurationObject configurationObject)
		{
			
			LandscapeServiceSidePanel lsp = configurationObject as LandscapeServiceSidePanel;
			if (lsp == null)
			{
				return;
			}

			
			SidePanelModel model = _viewmodel.GetPanelByIdAndType(lsp.GUID, PanelType.Local);
			if (model != null)
			{
				_viewmodel.RemovePanel(model);
				InvokePanelConfigurationChanged(new PanelConfigurationChangedArgs(false, model));
			}
		}

		/// <summary>
		/// A rename for an unknown GUID adds a new local panel. No event is raised, since only the
		/// title changes.
		/// </summary>
		protected override void EvServiceRenamed(LandscapeService service, String oldName, String newName)
		{
			if (service is LandscapeServiceSidePanel)
			{
				SidePanelModel model = _viewmodel.GetLocalPanelById(service.GUID);
				if (model == null)
				{
                    model = new SidePanelModel() { Type = PanelType.Local, Id = service.GUID };
                    model.Title = newName;
					_viewmodel.AddPanel(model);
				}

				model.Title = newName;
			}
		}

		protected override void EvPropertyChanged(CfgProperty property)
		{
			ConfigurationObject correspondingConfigurationObject = property.CorrespondingConfigurationObject;
			
			LandscapeServiceSidePanel lsp = correspondingConfigurationObject as LandscapeServiceSidePanel;
			if (lsp == null)
			{
				return;
			}

			// Only Name and Url properties are mirrored; changes to other properties of the
			// service are ignored.
			if (property.PropertyId == CfgEnums.Name || property.PropertyId == CfgEnums.Url)
			{
				if (correspondingConfigurationObject == null)
				{
					return;
				}

				SidePanelModel model = _viewmodel.GetLocalPanelById(correspondingConfigurationObject.GUID);
				if (model == null)
				{
					model = new SidePanelModel() { Type = PanelType.Local, Id = correspondingConfigurationObject.GUID };
					_viewmodel.AddPanel(model);
				}

				if (property.PropertyId == CfgEnums.Name)
				{
					model.Title = ((LandscapeService)lsp).Name;
				}
				else if (property.PropertyId == CfgEnums.Url)
				{
					model.PanelUrl = lsp.Url;
					// Only URL changes request a reload; a name change updates the title without
					// raising the event.
					InvokePanelConfigurationChanged(new PanelConfigurationChangedArgs(true, model));
				}
			}
		}
	}
}
