/*
 * Declares callbacks that report the outcome of creating or modifying connection and shortcut
 * entries; each receives the dialog result, a flag saying whether the landscape was modified, and
 * the affected service entry.
 */
using dramevel.nw.nwbc.config;
using ServiceLandscape = dramevel.nw.nwbc.config.ServiceLandscape;

namespace dramevel.nw.nwbc.core.implementation.sapgui
{
	public interface ISapGuiUiListener
	{
		void OnConnectionEntryCreated(GuiDialogResult dialogResult, bool landscapeModified, ServiceLandscape.LandscapeServiceSapGui service);

		/// <summary>
		/// Unlike the creation callbacks, both modification callbacks also receive a uuid string
		/// alongside the entry.
		/// </summary>
		void OnConnectionEntryModified(GuiDialogResult dialogResult, bool landscapeModified, string uuid, ServiceLandscape.LandscapeServiceSapGui service);

		void OnShortcutEntryCreated(GuiDialogResult dialogResult, bool landscapeModified, ServiceLandscape.LandscapeServiceShortcut service);

		void OnShortcutEntryModified(GuiDialogResult dialogResult, bool landscapeModified, string uuid, ServiceLandscape.LandscapeServiceShortcut service);
	}
}
