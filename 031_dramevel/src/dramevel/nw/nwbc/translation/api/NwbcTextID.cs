/*
 * Holds a fixed set of text IDs, each pairing a code ID with a translation ID, and lets callers
 * reach them through a public static field or by code ID through Get. Every field initializer
 * calls the private constructor, and the constructor adds the new instance to the shared
 * AllInstances dictionary under its code ID. The dictionary therefore fills in declaration order
 * while the type initializer runs. Get is a plain lookup in that dictionary and returns null for
 * code IDs that were never registered. AllInstances has to stay declared above every ID field,
 * because static initializers run top to bottom and the constructor writes into it.
 */
using System.Collections.Generic;

namespace dramevel.nw.nwbc.translation.api
{
    /*
     * DO NOT CHANGE the IDs because they are used from the GUI as well.
     * DO NOT CHANGE the IDs because changed IDs will invalidate all translations of them.
     *          Instead MARK the old ID as obsolete so instead create new IDs and assign them
     *          to related GUI code. Just changing GUI code references of IDs will not lead to
     *          missing translations or running into NullPointer exceptions !
     */
    public class NwbcTextID
    {
        /// <summary>
        /// Keyed by code ID only, so a lookup by the GUI-facing name goes straight to the instance.
        /// Nothing indexes by translation ID, so finding the instance for a value such as "Sh9"
        /// means scanning Values. The field is internal and not readonly, so other code in the
        /// assembly can add, remove or replace entries, and Get reflects those changes. Its
        /// initializer must stay above the first ID field: if it were moved below, it would still
        /// be null when the first constructor call writes into it, and type initialization would
        /// fail.
        /// </summary>
        internal static Dictionary<string, NwbcTextID> AllInstances = new Dictionary<string,NwbcTextID>();        
       
        /// <summary>
        /// The exact key under which the constructor registered this instance; ToString prints it
        /// first.
        /// </summary>
        internal string _codeId;
        /// <summary>
        /// The translation key paired with the code ID. It is kept exactly as passed, with no check
        /// for format, duplicates or letter case, so values such as "Sh182-2a" and "SH226a" are
        /// stored verbatim.
        /// </summary>
        internal string _translationId;

        /// <summary>
        /// Joins both IDs with an arrow, for example SH_OK_BUTTON gives "SH_OK_BUTTON -&gt; Sh9".
        /// String concatenation treats null as empty, so a null translation ID would print as
        /// "SH_OK_BUTTON -&gt; ".
        /// </summary>
        public override string ToString ()
        {
            return this._codeId + " -> " + this._translationId;
        }
         
        /// <summary>
        /// Returns the registered instance whose code ID matches id exactly, or null when there is
        /// none, so callers must check for null before using the result. Matching uses the
        /// dictionary's default string comparer, which is ordinal and case-sensitive:
        /// Get("SH_OK_BUTTON") returns the instance holding "Sh9", while Get("sh_ok_button")
        /// returns null. A null id makes ContainsKey throw ArgumentNullException instead of
        /// returning null. Because Get reads a static field, the type initializer has run, and
        /// every field below has registered itself, before the lookup happens.
        /// </summary>
        public static NwbcTextID Get(string id)
        {
            // Checking ContainsKey first keeps the indexer from throwing KeyNotFoundException for
            // an unknown code ID, at the cost of two dictionary lookups for a known one.
            if (!AllInstances.ContainsKey(id))
                return null;
            else
                return AllInstances[id];
        }

        /// <summary>
        /// Private, so the only instances are the ones the field initializers in this class create;
        /// adding a new text means adding a new field here. Neither argument is validated.
        /// </summary>
        private NwbcTextID(string codeId, string translationId)
        {
            // Uses indexer assignment rather than Add, so a second instance with the same code ID
            // replaces the first without an exception. After that, Get returns the later instance,
            // while the earlier field still holds its own object. The instance is registered
            // before its fields are set, but nothing reads the dictionary in between.
            AllInstances[codeId] = this;
            this._codeId = codeId;
            this._translationId = translationId;
        }

        #region ID Definitions

        /// <summary>
        /// The first registration. When this initializer runs, AllInstances already exists because
        /// it is declared above. The fields are public static and not readonly: assigning a new
        /// value to one changes what code reading that field sees, but AllInstances keeps the
        /// instance registered here, and Get still returns it. The dictionary key is the code ID
        /// string; the field name is not used.
        /// </summary>
        public static NwbcTextID TXTID_FND_NAVIGATION_FAILED = new NwbcTextID("TXTID_FND_NAVIGATION_FAILED", "FNavFail");
        /// <summary>
        /// A separate key from the entry above despite the shared stem. Get does no prefix or
        /// partial matching, so "TXTID_FND_NAVIGATION_FAILED" never returns this instance.
        /// </summary>
        public static NwbcTextID TXTID_FND_NAVIGATION_FAILED2 = new NwbcTextID("TXTID_FND_NAVIGATION_FAILED2", "FNavFail2");
        /// <summary>
        /// The TXTID_ prefix is only part of the key string. These entries share the same
        /// dictionary as the SH_ entries and are found in the same way.
        /// </summary>
        public static NwbcTextID TXTID_FND_NAVIGATION_TREE_FAILED_1 = new NwbcTextID("TXTID_FND_NAVIGATION_TREE_FAILED_1", "FNavTreeFail1");
        public static NwbcTextID TXTID_FND_NAVIGATION_TREE_FAILED_2 = new NwbcTextID("TXTID_FND_NAVIGATION_TREE_FAILED_2", "FNavTreeFail2");
        public static NwbcTextID TXTID_FND_NAVIGATION_TREE_FAILED_3 = new NwbcTextID("TXTID_FND_NAVIGATION_TREE_FAILED_3", "FNavTreeFail3");


        /// <summary>
        /// ToString on this instance yields "SH_SAME_ITEM_EXISTS -&gt; Sh5".
        /// </summary>
        public static NwbcTextID SH_SAME_ITEM_EXISTS = new NwbcTextID("SH_SAME_ITEM_EXISTS", "Sh5");

        /// <summary>
        /// "Sh5a" is a different string from "Sh5" above, and the class treats the two as unrelated
        /// values.
        /// </summary>
        public static NwbcTextID SH_CONNECTION_NAME_EMPTY = new NwbcTextID("SH_CONNECTION_NAME_EMPTY", "Sh5a");



		/// <summary>
		/// The mixed tab and space indentation in this region has no effect; only the two string
		/// arguments reach the instance.
		/// </summary>
		public static NwbcTextID SH_NEW_BUTTON = new NwbcTextID("SH_NEW_BUTTON", "Sh6");
        public static NwbcTextID SH_NEW_SHORTCUT_BUTTON = new NwbcTextID("SH_NEW_SHORTCUT_BUTTON", "Sh6b");
        /// <summary>
        /// Declaration order does not follow translation-ID order: "Sh6a" is registered after
        /// "Sh6b". Order matters only if two fields share a code ID, in which case the one declared
        /// later wins in AllInstances.
        /// </summary>
        public static NwbcTextID SH_COPY_BUTTON = new NwbcTextID("SH_COPY_BUTTON", "Sh6a");

        public static NwbcTextID SH_SAPGUI_SHORTCUT = new NwbcTextID("SH_SAPGUI_SHORTCUT", "Sh6c");

        public static NwbcTextID SH_SAPGUI_CONNECTION = new NwbcTextID("SH_SAPGUI_CONNECTION", "Sh6d");

        public static NwbcTextID SH_NWBC_CONNECTION = new NwbcTextID("SH_NWBC_CONNECTION", "Sh6e");

        public static NwbcTextID SH_FIORI_CONNECTION = new NwbcTextID("SH_FIORI_CONNECTION", "Sh6p");

		public static NwbcTextID SH_NEW_SUBFOLDER = new NwbcTextID("SH_NEW_SUBFOLDER", "Sh6f");
		public static NwbcTextID SH_NEW_ENTRY = new NwbcTextID("SH_NEW_ENTRY", "Sh6g");
		public static NwbcTextID SH_NEW_WORKSPACE = new NwbcTextID("SH_NEW_WORKSPACE", "Sh6h");
		public static NwbcTextID SH_RENAME = new NwbcTextID("SH_RENAME", "Sh6i");
		/// <summary>
		/// SH_COPY and SH_COPY_BUTTON are separate keys with separate translation IDs, "Sh6k" and
		/// "Sh6a". The extra spaces before the equals sign lie outside the literals and never reach
		/// the key.
		/// </summary>
		public static NwbcTextID SH_COPY   = new NwbcTextID("SH_COPY", "Sh6k");
        public static NwbcTextID SH_PASTE  = new NwbcTextID("SH_PASTE", "Sh6l");
		public static NwbcTextID SH_SAPGUI_SHORTCUT_TOOLTIP  = new NwbcTextID("SH_SAPGUI_SHORTCUT_TOOLTIP", "Sh6m");
		public static NwbcTextID SH_SAPGUI_CONNECTION_TOOLTIP    = new NwbcTextID("SH_SAPGUI_CONNECTION_TOOLTIP", "Sh6n");
		public static NwbcTextID SH_NWBC_CONNECTION_TOOLTIP  = new NwbcTextID("SH_NWBC_CONNECTION_TOOLTIP", "Sh6o");
		public static NwbcTextID SH_FIORI_CONNECTION_TOOLTIP  = new NwbcTextID("SH_FIORI_CONNECTION_TOOLTIP", "Sh6q");

		public static NwbcTextID SH_DELETE_BUTTON = new NwbcTextID("SH_DELETE_BUTTON", "Sh7");
		public static NwbcTextID SH_FILTER_BUTTON = new NwbcTextID("SH_FILTER_BUTTON", "Sh7a");
        public static NwbcTextID SH_UP_BUTTON = new NwbcTextID("SH_UP_BUTTON", "Sh7b");
        public static NwbcTextID SH_DOWN_BUTTON = new NwbcTextID("SH_DOWN_BUTTON", "Sh7c");

		public static NwbcTextID SH_APPLY_BUTTON    = new NwbcTextID("SH_APPLY_BUTTON", "Sh8");
		public static NwbcTextID SH_LOGON_BUTTON    = new NwbcTextID("SH_LOGON_BUTTON", "Sh8a");
		public static NwbcTextID SH_SHOW_TREEVIEW_BUTTON = new NwbcTextID("SH_SHOW_TREEVIEW_BUTTON", "Sh8b");
		public static NwbcTextID SH_HIDE_TREEVIEW_BUTTON = new NwbcTextID("SH_HIDE_TREEVIEW_BUTTON", "Sh8c");
		public static NwbcTextID SH_LOGON_WITH_IE_BUTTON = new NwbcTextID("SH_LOGON_WITH_IE_BUTTON", "Sh8d");
		public static NwbcTextID SH_LOGON_WITH_CHROMIUM_BUTTON = new NwbcTextID("SH_LOGON_WITH_CHROMIUM_BUTTON", "Sh8e");
		public static NwbcTextID SH_LOGON_WITH_IEOLD_BUTTON = new NwbcTextID("SH_LOGON_WITH_IEOLD_BUTTON", "Sh8f");
		public static NwbcTextID SH_LOGON_WITH_EDGE_BUTTON = new NwbcTextID("SH_LOGON_WITH_EDGE_BUTTON", "Sh8g");

		/// <summary>
		/// Get("SH_OK_BUTTON") returns this object, whose ToString is "SH_OK_BUTTON -&gt; Sh9".
		/// </summary>
		public static NwbcTextID SH_OK_BUTTON       = new NwbcTextID("SH_OK_BUTTON", "Sh9");
		public static NwbcTextID SH_NEXT_BUTTON     = new NwbcTextID("SH_NEXT_BUTTON", "Sh9a");
		public static NwbcTextID SH_DEFAULT_BUTTON  = new NwbcTextID("SH_DEFAULT_BUTTON", "Sh9d");
		public static NwbcTextID SH_BACK_BUTTON     = new NwbcTextID("SH_BACK_BUTTON", "Sh9b");
		public static NwbcTextID SH_FINISH_BUTTON   = new NwbcTextID("SH_FINISH_BUTTON", "Sh9c");
		/// <summary>
		/// Translation IDs are handled only as whole strings, so "Sh10" and "Sh10b" are no more
		/// related to each other than either is to "Sh9".
		/// </summary>
		public static NwbcTextID SH_CANCEL_BUTTON   = new NwbcTextID("SH_CANCEL_BUTTON", "Sh10");
		public static NwbcTextID SH_IGNORE_BUTTON   = new NwbcTextID("SH_IGNORE_BUTTON", "Sh10b");
		public static NwbcTextID SH_RESET_BUTTON    = new NwbcTextID("SH_RESET_BUTTON", "Sh10c");

        public static NwbcTextID SH_SETTINGS_TITLE  = new NwbcTextID("SH_SETTINGS_TITLE", "Sh11");
        public static NwbcTextID SH_FOLDER_NAME     = new NwbcTextID("SH_FOLDER_NAME", "Sh11a");
		public static NwbcTextID SH_WORKSPACE_NAME  = new NwbcTextID("SH_WORKSPACE_NAME", "Sh11b");

        public static NwbcTextID SH_YES_BUTTON      = new NwbcTextID("SH_YES_BUTTON", "Sh13");
		public static NwbcTextID SH_NO_BUTTON       = new NwbcTextID("SH_NO_BUTTON", "Sh14");
		public static NwbcTextID SH_CONFIRM_DELETE_TITLE = new NwbcTextID("SH_CONFIRM_DELETE_TITLE", "Sh15");
        public static NwbcTextID SH_CONFIRM_EDIT_TITLE = new NwbcTextID("SH_CONFIRM_EDIT_TITLE", "Sh15a");

		public static NwbcTextID SH_CONFIRM_DELETE_QUESTION = new NwbcTextID("SH_CONFIRM_DELETE_QUESTION", "Sh16");
		public static NwbcTextID SH_CONFIRM_DELETE_SUBFOLDER_QUESTION = new NwbcTextID("SH_CONFIRM_DELETE_SUBFOLDER_QUESTION", "Sh16a");
		public static NwbcTextID SH_CONFIRM_DELETE_WORKSPACE_QUESTION = new NwbcTextID("SH_CONFIRM_DELETE_WORKSPACE_QUESTION", "Sh16b");
		public static NwbcTextID SH_CONFIRM_DELETE_EXTENSION = new NwbcTextID("SH_CONFIRM_DELETE_EXTENSION", "Sh16c");
        public static NwbcTextID SH_CONFIRM_EDIT_MULTI_CONNECTION = new NwbcTextID("SH_CONFIRM_EDIT_MULTI_CONNECTION", "Sh16d");

        public static NwbcTextID SH_ADD_FAVORITE_MENU = new NwbcTextID("SH_ADD_FAVORITE_MENU", "Sh17");
        public static NwbcTextID SH_CONNECT_BUTTON = new NwbcTextID("SH_CONNECT_BUTTON", "Sh18");

		public static NwbcTextID SH_UNTITLED_SERVICE = new NwbcTextID("SH_UNTITLED_SERVICE", "Sh19");
        public static NwbcTextID SH_NEW_SERVICE = new NwbcTextID("SH_NEW_SERVICE", "Sh19a");

        public static NwbcTextID SH_DISCARD_BUTTON = new NwbcTextID("SH_DISCARD_BUTTON", "Sh25");
		public static NwbcTextID SH_UNSAVED_DATA_TITLE = new NwbcTextID("SH_UNSAVED_DATA_TITLE", "Sh26");
		public static NwbcTextID SH_CONFIG_CONFIRM  = new NwbcTextID("SH_CONFIG_CONFIRM", "Sh27");

        public static NwbcTextID SH_RENAME_FAVORITE_TITLE  = new NwbcTextID("SH_RENAME_FAVORITE_TITLE", "Sh28");
		public static NwbcTextID SH_SEARCH_TITLE_ADV_WITH_TEXT = new NwbcTextID("SH_SEARCH_TITLE_ADV_WITH_TEXT", "Sh29");
        public static NwbcTextID SH_SEARCH_TITLE_ADV_NO_TEXT = new NwbcTextID("SH_SEARCH_TITLE_ADV_NO_TEXT", "Sh30");
        public static NwbcTextID SH_SEARCH_TITLE_STD         = new NwbcTextID("SH_SEARCH_TITLE_STD", "Sh31");
        public static NwbcTextID SH_MORE_COLLECTION_ITEMS_BUTTON = new NwbcTextID("SH_MORE_COLLECTION_ITEMS_BUTTON", "Sh32");
        public static NwbcTextID SH_CONNECTING_TITLE    = new NwbcTextID("SH_CONNECTING_TITLE", "Sh33");

		public static NwbcTextID SH_LOG_ON_TO_TITLE = new NwbcTextID("SH_LOG_ON_TO_TITLE", "Sh35");
		public static NwbcTextID SH_LOADING_NAVIGATION_DATA_TITLE = new NwbcTextID("SH_LOADING_NAVIGATION_DATA_TITLE", "Sh36");
        public static NwbcTextID SH_NAVIGATION_DATA_TOO_BIG = new NwbcTextID("SH_NAVIGATION_DATA_TOO_BIG", "Sh36a");

        public static NwbcTextID SH_CONFIG_SYSTEMS_TAB = new NwbcTextID("SH_CONFIG_SYSTEMS_TAB", "Sh37a");
		public static NwbcTextID SH_CONNECTION_TO_FAILED_TITLE = new NwbcTextID("SH_CONNECTION_TO_FAILED_TITLE", "Sh39");
		public static NwbcTextID SH_CONNECTING_ERROR    = new NwbcTextID("SH_CONNECTING_ERROR", "Sh40");
		public static NwbcTextID SH_CONFIRM_DISCARD_BUTTON = new NwbcTextID("SH_CONFIRM_DISCARD_BUTTON", "Sh41");
		/// <summary>
		/// SH_CONFIRM_NAVIGATION, holding "Sh42a", is declared before
		/// SH_CONFIRM_WINDOW_CLOSE_TITLE, holding "Sh42". Because the keys are code IDs, this order
		/// has no effect on lookups.
		/// </summary>
		public static NwbcTextID SH_CONFIRM_NAVIGATION = new NwbcTextID("SH_CONFIRM_NAVIGATION", "Sh42a");
		public static NwbcTextID SH_CONFIRM_WINDOW_CLOSE_TITLE = new NwbcTextID("SH_CONFIRM_WINDOW_CLOSE_TITLE", "Sh42");
        public static NwbcTextID SH_CONFIRM_TAB_CLOSE_TITLE = new NwbcTextID("SH_CONFIRM_TAB_CLOSE_TITLE", "Sh42b");

		public static NwbcTextID SH_CANVAS_DIRTY = new NwbcTextID("SH_CANVAS_DIRTY", "Sh43a");
		public static NwbcTextID SH_CANVAS_DIRTY_CLOSING = new NwbcTextID("SH_CANVAS_DIRTY_CLOSING", "Sh43c");
		public static NwbcTextID SH_SINGLE_WINDOW_DIRTY = new NwbcTextID("SH_SINGLE_WINDOW_DIRTY", "Sh43");
		public static NwbcTextID SH_SINGLE_WINDOW_DIRTY_LOGOFF = new NwbcTextID("SH_SINGLE_WINDOW_DIRTY_LOGOFF", "Sh43b");
		public static NwbcTextID SH_MULTIPLE_WINDOWS_DIRTY = new NwbcTextID("SH_MULTIPLE_WINDOWS_DIRTY", "Sh44");
		public static NwbcTextID SH_MULTIPLE_WINDOWS_DIRTY_LOGOFF = new NwbcTextID("SH_MULTIPLE_WINDOWS_DIRTY_LOGOFF", "Sh44a");
        public static NwbcTextID SH_APP_EXCEPTION_OCCURED = new NwbcTextID("SH_APP_EXCEPTION_OCCURED", "Sh45");
        public static NwbcTextID SH_APP_UNEXPECTED_ERROR_TITLE = new NwbcTextID("SH_APP_UNEXPECTED_ERROR_TITLE", "Sh46");
		public static NwbcTextID SH_APP_VERSION = new NwbcTextID("SH_APP_VERSION", "Sh47");
		public static NwbcTextID SH_ABOUT_COPYRIGHT1    = new NwbcTextID("SH_ABOUT_COPYRIGHT1", "Sh48");
		public static NwbcTextID SH_ABOUT_COPYRIGHT2    = new NwbcTextID("SH_ABOUT_COPYRIGHT2", "Sh48b"); 
		public static NwbcTextID SH_SYSTEM_INFO = new NwbcTextID("SH_SYSTEM_INFO", "Sh48a");

		public static NwbcTextID SH_NWBC = new NwbcTextID("SH_NWBC", "Sh49");
		public static NwbcTextID SH_RECENT_MENU = new NwbcTextID("SH_RECENT_MENU", "Sh50");
        public static NwbcTextID SH_WINDOW_MENU = new NwbcTextID("SH_WINDOW_MENU", "Sh50b");
        public static NwbcTextID SH_WINDOW_MENU_NEW_SHELL = new NwbcTextID("SH_WINDOW_MENU_NEW_SHELL", "Sh50c");
        public static NwbcTextID SH_WINDOW_MENU_EXIT_NWBC = new NwbcTextID("SH_WINDOW_MENU_EXIT_NWBC", "Sh50d");

        public static NwbcTextID SH_WINDOW_LOGOFF_EXIT_NWBC = new NwbcTextID("SH_WINDOW_LOGOFF_EXIT_NWBC", "Sh50e");

        public static NwbcTextID SH_MAIN_MENU = new NwbcTextID("SH_MAIN_MENU", "Sh50f");
        
        public static NwbcTextID SH_FAVORITES_MENU = new NwbcTextID("SH_FAVORITES_MENU", "Sh51");
        public static NwbcTextID SH_ABAP_FAVORITES_MENU = new NwbcTextID("SH_ABAP_FAVORITES_MENU", "Sh51b");
        public static NwbcTextID SH_WEB_FAVORITES_MENU = new NwbcTextID("SH_WEB_FAVORITES_MENU", "Sh51c");
        public static NwbcTextID SH_SYSTEM_FAVORITES_MENU = new NwbcTextID("SH_SYSTEM_FAVORITES_MENU", "Sh51d");
        
        public static NwbcTextID SH_SETTINGS_MENU = new NwbcTextID("SH_SETTINGS_MENU", "Sh52");
        
        public static NwbcTextID SH_LOGON_MENU = new NwbcTextID("SH_LOGON_MENU", "Sh53");
        public static NwbcTextID SH_LOGON_MENU_SELECTOR = new NwbcTextID("SH_LOGON_MENU_SELECTOR", "Sh53a");
        public static NwbcTextID SH_PERSONALIZE_LAYOUT_MENU = new NwbcTextID("SH_PERSONALIZE_LAYOUT_MENU", "Sh54");
        public static NwbcTextID SH_PERSONALIZE_MENU = new NwbcTextID("SH_PERSONALIZE_MENU", "Sh54a");
        public static NwbcTextID SH_CONNECTIONS_MENU = new NwbcTextID("SH_CONNECTIONS_MENU", "Sh54b");
        public static NwbcTextID SH_SYSTEMS_MENU = new NwbcTextID("SH_SYSTEMS_MENU", "Sh54c");
        public static NwbcTextID SH_SEARCH_PROVIDERS_MENU = new NwbcTextID("SH_SEARCH_PROVIDERS_MENU", "Sh54d");
        public static NwbcTextID SH_SIDE_PANEL_MENU = new NwbcTextID("SH_SIDE_PANEL_MENU", "Sh54e");
        public static NwbcTextID SH_ADVANCED_MENU = new NwbcTextID("SH_ADVANCED_MENU", "Sh54f");
        public static NwbcTextID SH_SUPPORT_MENU = new NwbcTextID("SH_SUPPORT_MENU", "Sh54g");
        public static NwbcTextID SH_CONNECTION_CAPTION = new NwbcTextID("SH_CONNECTION_CAPTION", "Sh54h");
        public static NwbcTextID SH_WORKSPACES_CAPTION = new NwbcTextID("SH_WORKSPACES_CAPTION", "Sh54i");
        public static NwbcTextID SH_SYSTEMLIST_CAPTION = new NwbcTextID("SH_SYSTEMLIST_CAPTION", "Sh54j");
        public static NwbcTextID SH_DATA_PRIVACY_MENU = new NwbcTextID("SH_DATA_PRIVACY_MENU", "Sh54k");
        public static NwbcTextID SH_SYSTEMS_CAPTION = new NwbcTextID("SH_SYSTEMS_CAPTION", "Sh54l");

        public static NwbcTextID SH_SERVICE_TEMPLATE_TOOLTIP = new NwbcTextID("SH_SERVICE_TEMPLATE_TOOLTIP", "Sh55");

        public static NwbcTextID SH_HELP_MENU = new NwbcTextID("SH_HELP_MENU", "Sh56");
        public static NwbcTextID SH_ON_SCREEN_EXPLANATIONS_MENU = new NwbcTextID("SH_ON_SCREEN_EXPLANATIONS_MENU", "Sh58");
        public static NwbcTextID SH_LEARNING_CENTER_MENU = new NwbcTextID("SH_LEARNING_CENTER_MENU", "Sh59");
        public static NwbcTextID SH_CONTACT_SUPPORT_MENU = new NwbcTextID("SH_CONTACT_SUPPORT_MENU", "Sh60");
        public static NwbcTextID SH_LICENSE_AGREEMENT_MENU = new NwbcTextID("SH_LICENSE_AGREEMENT_MENU", "Sh61");
        public static NwbcTextID SH_TUTORIAL_HELP_MENU = new NwbcTextID("SH_TUTORIAL_HELP_MENU", "Sh61b");
        public static NwbcTextID SH_ABOUT_MENU = new NwbcTextID("SH_ABOUT_MENU", "Sh62");

        public static NwbcTextID SH_SHOW_DOCS = new NwbcTextID("SH_SHOW_DOCS", "Sh62c");
        public static NwbcTextID SH_VIEW_MENU = new NwbcTextID("SH_VIEW_MENU", "Sh62d");
        public static NwbcTextID SH_VIEW_ZOOM_CUSTOM_MENU = new NwbcTextID("SH_VIEW_ZOOM_CUSTOM_MENU", "Sh62e");
        public static NwbcTextID SH_VIEW_ZOOM_RESET_MENU = new NwbcTextID("SH_VIEW_ZOOM_RESET_MENU", "Sh62f");

        public static NwbcTextID SH_SUPPORT_REPORT = new NwbcTextID("SH_SUPPORT_REPORT", "Sh62g");
        public static NwbcTextID SH_SUPPORT_REPORT_TITLE = new NwbcTextID("SH_SUPPORT_REPORT_TITLE", "Sh62h");
        public static NwbcTextID SH_SEARCH_IN           = new NwbcTextID("SH_SEARCH_IN", "Sh63");
		/// <summary>
		/// The tabs and spaces around the arguments in this block are layout only. The key
		/// registered here is exactly "SH_SUP_REP_CREATE", with no padding.
		/// </summary>
		public static NwbcTextID SH_SUP_REP_CREATE			   	= new NwbcTextID("SH_SUP_REP_CREATE" , "Sh63a");
		public static NwbcTextID SH_SUP_REP_NWBC_SUPREP          	= new NwbcTextID("SH_SUP_REP_NWBC_SUPREP"	, "Sh63b");
		public static NwbcTextID SH_SUP_REP_CREATED_WITH		  	= new NwbcTextID("SH_SUP_REP_CREATED_WITH"	, "Sh63c");
		public static NwbcTextID SH_SUP_REP_OVV				  	= new NwbcTextID("SH_SUP_REP_OVV"			, "Sh63d");
		public static NwbcTextID SH_SUP_REP_SELECT				  	= new NwbcTextID("SH_SUP_REP_SELECT"		, "Sh63e");
		public static NwbcTextID SH_SUP_REP_ADDITIONAL			  	= new NwbcTextID("SH_SUP_REP_ADDITIONAL"	, "Sh63f");
		public static NwbcTextID SH_SUP_REP_CLT_INF 				= new NwbcTextID("SH_SUP_REP_CLT_INF"		, "Sh63h");
		public static NwbcTextID SH_SUP_REP_NAV_TREE				= new NwbcTextID("SH_SUP_REP_NAV_TREE"		, "Sh63i");
		public static NwbcTextID SH_SUP_REP_RNT_CCH				= new NwbcTextID("SH_SUP_REP_RNT_CCH"		, "Sh63j");
		public static NwbcTextID SH_SUP_REP_SH_TRC				  	= new NwbcTextID("SH_SUP_REP_SH_TRC"		, "Sh63k");
		public static NwbcTextID SH_SUP_REP_DMPS				  	= new NwbcTextID("SH_SUP_REP_DMPS"			, "Sh63l");
		public static NwbcTextID SH_SUP_REP_ABP_INF				= new NwbcTextID("SH_SUP_REP_ABP_INF"		, "Sh63m");
		public static NwbcTextID SH_SUP_REP_WNDS				  	= new NwbcTextID("SH_SUP_REP_WNDS"			, "Sh63n");
		public static NwbcTextID SH_SUP_REP_CNTS				  	= new NwbcTextID("SH_SUP_REP_CNTS"			, "Sh63o");
		public static NwbcTextID SH_SUP_REP_FLG_REC				= new NwbcTextID("SH_SUP_REP_FLG_REC"		, "Sh63p");
		public static NwbcTextID SH_SUP_REP_SCR_SHTS			  	= new NwbcTextID("SH_SUP_REP_SCR_SHTS"		, "Sh63q");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_RNT_CCH	  	= new NwbcTextID("SH_SUP_REP_STAT_SAV_RNT_CCH"	, "Sh63r");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_NAV_TRE		= new NwbcTextID("SH_SUP_REP_STAT_SAV_NAV_TRE"	, "Sh63s");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_CNT_SUM		= new NwbcTextID("SH_SUP_REP_STAT_SAV_CNT_SUM"	, "Sh63t");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_RET_SYS		= new NwbcTextID("SH_SUP_REP_STAT_SAV_RET_SYS"	, "Sh63u");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_RET_NAV		= new NwbcTextID("SH_SUP_REP_STAT_SAV_RET_NAV"	, "Sh63v");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_RET_TRB		= new NwbcTextID("SH_SUP_REP_STAT_SAV_RET_TRB"	, "Sh63w");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_SYS_OVV		= new NwbcTextID("SH_SUP_REP_STAT_SAV_SYS_OVV"	, "Sh63x");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_CLT_INF		= new NwbcTextID("SH_SUP_REP_STAT_SAV_CLT_INF"	, "Sh63y");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_SHL_TRC		= new NwbcTextID("SH_SUP_REP_STAT_SAV_SHL_TRC"	, "Sh63z");
		/// <summary>
		/// After "Sh63z" the translation IDs continue as "Sh63za", "Sh63zb" and "Sh63zc". They are
		/// stored verbatim, and the class relies on no ordering among them.
		/// </summary>
		public static NwbcTextID SH_SUP_REP_STAT_SAV_DMP			= new NwbcTextID("SH_SUP_REP_STAT_SAV_DMP"		, "Sh63za");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_CNT			= new NwbcTextID("SH_SUP_REP_STAT_SAV_CNT"		, "Sh63zb");
		public static NwbcTextID SH_SUP_REP_STAT_SAV_SCR_SHT		= new NwbcTextID("SH_SUP_REP_STAT_SAV_SCR_SHT"	, "Sh63zc");

        public static NwbcTextID SH_SEARCH_FOR          = new NwbcTextID("SH_SEARCH_FOR", "Sh64");
        public static NwbcTextID SH_ADVANCED_SEARCH     = new NwbcTextID("SH_ADVANCED_SEARCH", "Sh65");
        public static NwbcTextID SH_GO_SEARCH           = new NwbcTextID("SH_GO_SEARCH", "Sh66");
        public static NwbcTextID SH_EDIT_FAVORITE_TRANSACTION = new NwbcTextID("SH_EDIT_FAVORITE_TRANSACTION", "Sh67");
        public static NwbcTextID SH_EDIT_FAVORITE_WEBDYNPRO = new NwbcTextID("SH_EDIT_FAVORITE_WEBDYNPRO", "Sh67a");
        public static NwbcTextID SH_EDIT_FAVORITE_NAME = new NwbcTextID("SH_EDIT_FAVORITE_NAME", "Sh68");
        public static NwbcTextID SH_EDIT_FAVORITE_URL = new NwbcTextID("SH_EDIT_FAVORITE_URL", "Sh69");
        public static NwbcTextID SH_EDIT_FAVORITE_URL_INITIAL = new NwbcTextID("SH_EDIT_FAVORITE_URL_INITIAL", "Sh69a");
        public static NwbcTextID SH_EDIT_FAVORITE_URL_CURRENT = new NwbcTextID("SH_EDIT_FAVORITE_URL_CURRENT", "Sh69b");


        public static NwbcTextID SH_LOGON_LOADING_FAILED_TITLE = new NwbcTextID("SH_LOGON_LOADING_FAILED_TITLE", "Sh70");
        public static NwbcTextID SH_LOGON_LOADING_FAILED_MSG = new NwbcTextID("SH_LOGON_LOADING_FAILED_MSG", "Sh71");
        public static NwbcTextID SH_LOGON_LOADING_FAILED_BUTTON = new NwbcTextID("SH_LOGON_LOADING_FAILED_BUTTON", "Sh72");
        public static NwbcTextID SH_LOGON_FAILED_NO_URL = new NwbcTextID("SH_LOGON_FAILED_NO_URL", "Sh72b");
        public static NwbcTextID SH_LOGON_FAILED_INVALID_URL = new NwbcTextID("SH_LOGON_FAILED_INVALID_URL", "Sh72c");
		public static NwbcTextID SH_LOGON_FAILED_TRAY_TITLE = new NwbcTextID("SH_LOGON_FAILED_TRAY_TITLE", "Sh72d");

		public static NwbcTextID SH_LOGON_FAILED_REASON_UNKNOWN = new NwbcTextID("SH_LOGON_FAILED_REASON_UNKNOWN", "Sh72e");
		public static NwbcTextID SH_LOGON_FAILED_SYSTEMINFO_NULL = new NwbcTextID("SH_LOGON_FAILED_SYSTEMINFO_NULL", "Sh72g");
		public static NwbcTextID SH_LOGON_FAILED_SYSTEMINFO_SHUTDOWN = new NwbcTextID("SH_LOGON_FAILED_SYSTEMINFO_SHUTDOWN", "Sh72f");

		/// <summary>
		/// Get needs the code ID "SH_WARING_TRACING_ON_MESSAGE" spelled exactly as here; no near
		/// match is tried.
		/// </summary>
		public static NwbcTextID SH_TRACING_ON_TITLE = new NwbcTextID("SH_TRACING_ON_TITLE", "Sh73");
		public static NwbcTextID SH_WARING_TRACING_ON_MESSAGE = new NwbcTextID("SH_WARING_TRACING_ON_MESSAGE", "Sh74");
		public static NwbcTextID SH_DETAILED_TRACING_ON_MESSAGE = new NwbcTextID("SH_DETAILED_TRACING_ON_MESSAGE", "Sh74a");

		public static NwbcTextID SH_SAVETODISK	= new NwbcTextID("SH_SAVETODISK", "Sh78");
		public static NwbcTextID SH_SAVEDUMPTODISK	= new NwbcTextID("SH_SAVEDUMPTODISK", "Sh78b");
        public static NwbcTextID SH_SAVEDUMPTODISK_DESCRIPTION_1 = new NwbcTextID("SH_SAVEDUMPTODISK_DESCRIPTION_1", "Sh78c");
        public static NwbcTextID SH_SAVEDUMPTODISK_DESCRIPTION_2 = new NwbcTextID("SH_SAVEDUMPTODISK_DESCRIPTION_2", "Sh78d");

        public static NwbcTextID SH_POPUP_DETAILS = new NwbcTextID("SH_POPUP_DETAILS", "Sh83");
        public static NwbcTextID SH_PERSONALIZE_WORK_AREA_MENU = new NwbcTextID("SH_PERSONALIZE_WORK_AREA_MENU", "Sh84");

        public static NwbcTextID SH_SEARCH_DESKTOP = new NwbcTextID("SH_SEARCH_DESKTOP", "Sh90");
        public static NwbcTextID SH_ENTERPRISE_SEARCH = new NwbcTextID("SH_ENTERPRISE_SEARCH", "Sh90a");

        public static NwbcTextID SH_INSTCHECK_WARN_CONTACT_ADMIN  = new NwbcTextID("SH_INSTCHECK_WARN_CONTACT_ADMIN","Sh143");
        public static NwbcTextID SH_INSTCHECK_NOT_NWBCEXE = new NwbcTextID("SH_INSTCHECK_NOT_NWBCEXE", "Sh144");
        public static NwbcTextID SH_INSTCHECK_NO_NWBCCORE = new NwbcTextID("SH_INSTCHECK_NO_NWBCCORE", "Sh145");
        public static NwbcTextID SH_INSTCHECK_EXPECTED_LOCATION = new NwbcTextID("SH_INSTCHECK_EXPECTED_LOCATION", "Sh146");
        public static NwbcTextID SH_INSTCHECK_UNEXPECTED_LOCATION = new NwbcTextID("SH_INSTCHECK_UNEXPECTED_LOCATION", "Sh147");
        public static NwbcTextID SH_INSTCHECK_UNEXPECTED_VERSION_M = new NwbcTextID("SH_INSTCHECK_UNEXPECTED_VERSION_M", "Sh148");
        public static NwbcTextID SH_INSTCHECK_UNEXPECTED_VERSION_N = new NwbcTextID("SH_INSTCHECK_UNEXPECTED_VERSION_N", "Sh149");
        public static NwbcTextID SH_INSTCHECK_CAPTION = new NwbcTextID("SH_INSTCHECK_CAPTION", "Sh150");
        public static NwbcTextID SH_INSTCHECK_NO_INCONSISTENCIES = new NwbcTextID("SH_INSTCHECK_NO_INCONSISTENCIES", "Sh151");

        public static NwbcTextID SH_TITLE_TRACING_OFF = new NwbcTextID("SH_TITLE_TRACING_OFF", "Sh152b");
        public static NwbcTextID SH_MSG_TRACING_OFF = new NwbcTextID("SH_MSG_TRACING_OFF", "Sh152c");

        /// <summary>
        /// The translation IDs here run "Sh153" to "Sh153c" and then "Sh154" to "Sh154i". The gaps
        /// and letter suffixes carry no meaning inside this class.
        /// </summary>
        public static NwbcTextID SH_STANDARD_THEME_NAME = new NwbcTextID("SH_STANDARD_THEME_NAME", "Sh153");
		public static NwbcTextID SH_NAVIGATION_TABS_LARGE = new NwbcTextID("SH_NAVIGATION_TABS_LARGE", "Sh153a");
		public static NwbcTextID SH_NAVIGATION_TABS_SMALL = new NwbcTextID("SH_NAVIGATION_TABS_SMALL", "Sh153b");
		public static NwbcTextID SH_CUSTOM_THEME_NAME = new NwbcTextID("SH_CUSTOM_THEME_NAME", "Sh153c");
        public static NwbcTextID SH_HIGHCONTRAST_THEME_NAME = new NwbcTextID("SH_HIGHCONTRAST_THEME_NAME", "Sh154");
        public static NwbcTextID SH_STANDARDLIGHT_THEME_NAME = new NwbcTextID("SH_STANDARDLIGHT_THEME_NAME", "Sh154a");
        public static NwbcTextID SH_BLUE_CRYSTAL_THEME_NAME = new NwbcTextID("SH_BLUE_CRYSTAL_THEME_NAME", "Sh154b");
        public static NwbcTextID SH_BELIZE_THEME_NAME = new NwbcTextID("SH_BELIZE_THEME_NAME", "Sh154c"); 
        public static NwbcTextID SH_SAP_HCB_THEME_NAME = new NwbcTextID("SH_SAP_HCB_THEME_NAME", "Sh154d");
        public static NwbcTextID SH_SAP_HCW_THEME_NAME = new NwbcTextID("SH_SAP_HCW_THEME_NAME", "Sh154e");
        public static NwbcTextID SH_CUSTOM_TM_DLD_ERR = new NwbcTextID("SH_CUSTOM_TM_DLD_ERR", "Sh154f");
		public static NwbcTextID SH_CUSTOM_TM_DLD_ERR_TITLE = new NwbcTextID("SH_CUSTOM_TM_DLD_ERR_TITLE", "Sh154g");
        public static NwbcTextID SH_QUARTZ_LIGHT_THEME_NAME = new NwbcTextID("SH_QUARTZ_LIGHT_THEME_NAME", "Sh154h");
        public static NwbcTextID SH_QUARTZ_DARK_THEME_NAME = new NwbcTextID("SH_QUARTZ_DARK_THEME_NAME", "Sh154i");

        public static NwbcTextID SH_SEND_MAIL_BUTTON = new NwbcTextID("SH_SEND_MAIL_BUTTON", "Sh155");
        public static NwbcTextID SH_COLLABORATE = new NwbcTextID("SH_COLLABORATE", "Sh156");

        public static NwbcTextID SH_ACTIONPAD_NOT_INSTALLED = new NwbcTextID("SH_ACTIONPAD_NOT_INSTALLED", "Sh157");
		public static NwbcTextID SH_ACTIONPAD_NOT_INSTALLED_MSG = new NwbcTextID("SH_ACTIONPAD_NOT_INSTALLED_MSG", "Sh157b");

		public static NwbcTextID SH_START_TRANSACTION = new NwbcTextID("SH_START_TRANSACTION", "Sh158");
		public static NwbcTextID SH_START_TRANSACTION_NEW_WINDOW = new NwbcTextID("SH_START_TRANSACTION_NEW_WINDOW", "Sh158b");
		public static NwbcTextID SH_START_KNOWN_TRANSACTION = new NwbcTextID("SH_START_KNOWN_TRANSACTION", "Sh158c");

		public static NwbcTextID SH_START_KNOWN_TRANSACTION_NEW_WINDOW = new NwbcTextID("SH_START_KNOWN_TRANSACTION_NEW_WINDOW", "Sh158d");
		public static NwbcTextID SH_START_TRANSACTION_SYSTEM = new NwbcTextID("SH_START_TRANSACTION_SYSTEM", "Sh158e");
		public static NwbcTextID SH_START_TRANSACTION_SYSTEM_NEW_WINDOW = new NwbcTextID("SH_START_TRANSACTION_SYSTEM_NEW_WINDOW", "Sh158f");

		public static NwbcTextID SH_OPEN_WINDOW_MANAGER = new NwbcTextID("SH_OPEN_WINDOW_MANAGER", "Sh159");
		public static NwbcTextID SH_SHOW_SPEEDBAR = new NwbcTextID("SH_SHOW_SPEEDBAR", "Sh159b");
		/// <summary>
		/// "Sh159b3" shares a prefix with the "Sh159b" of SH_SHOW_SPEEDBAR above, but the two are
		/// distinct values; nothing here splits or compares translation IDs.
		/// </summary>
		public static NwbcTextID SH_QUERY_TOO_LONG_TITLE	= new NwbcTextID("SH_QUERY_TOO_LONG_TITLE", "Sh159b3");
		public static NwbcTextID SH_TX_QUERY_TOO_LONG_TEXT	= new NwbcTextID("SH_TX_QUERY_TOO_LONG_TEXT", "Sh159b4");
		public static NwbcTextID SH_QUERY_TOO_LONG_TEXT	= new NwbcTextID("SH_QUERY_TOO_LONG_TEXT", "Sh159b5");
		public static NwbcTextID SH_REFRESH = new NwbcTextID("SH_REFRESH", "Sh159d");
		public static NwbcTextID SH_OPEN_NEW_WINDOW = new NwbcTextID("SH_OPEN_NEW_WINDOW", "Sh159d2");
        public static NwbcTextID SH_ACCELERATE_TIME = new NwbcTextID("SH_ACCELERATE_TIME", "Sh159e");
        public static NwbcTextID SH_ACCESS_MENU = new NwbcTextID("SH_ACCESS_MENU", "Sh159f");

        /// <summary>
        /// SH_STRETCH_SCREEN, holding "Sh159g6", is declared ahead of the "Sh159g1" to "Sh159g5"
        /// entries below. Placement affects only registration order.
        /// </summary>
        public static NwbcTextID SH_STRETCH_SCREEN = new NwbcTextID("SH_STRETCH_SCREEN", "Sh159g6");

		public static NwbcTextID SH_SHOW_FULLSCREEN = new NwbcTextID("SH_SHOW_FULLSCREEN", "Sh159g1");
        public static NwbcTextID SH_SHOW_SEARCH_BAR = new NwbcTextID("SH_SHOW_SEARCH_BAR", "Sh159g2");
        public static NwbcTextID SH_SHOW_QUICK_LAUNCH = new NwbcTextID("SH_SHOW_QUICK_LAUNCH", "Sh159g3");
        public static NwbcTextID SH_SHOW_NAVIGATION_TABS = new NwbcTextID("SH_SHOW_NAVIGATION_TABS", "Sh159g4");
        public static NwbcTextID SH_SHOW_NAVIGATION_PANEL = new NwbcTextID("SH_SHOW_NAVIGATION_PANEL", "Sh159g5");

        public static NwbcTextID SH_SAPGUI_INTEGR_HEADER = new NwbcTextID("SH_SAPGUI_INTEGR_HEADER", "Sh160");
        public static NwbcTextID SH_SAPGUI_PIPE_SHUTDOWN = new NwbcTextID("SH_SAPGUI_PIPE_SHUTDOWN", "Sh161");
        public static NwbcTextID SH_SAPGUI_THEME_SWITCH = new NwbcTextID("SH_SAPGUI_THEME_SWITCH", "Sh161a");
        public static NwbcTextID SH_SAPGUI_THEME_INFO = new NwbcTextID("SH_SAPGUI_THEME_INFO", "Sh161b");
        
        public static NwbcTextID SH_SAPGUI_FONTSIZE_INFO = new NwbcTextID("SH_SAPGUI_FONTSIZE_INFO", "Sh161c");
        public static NwbcTextID SH_SAPGUI_FONTSIZE_SWITCH = new NwbcTextID("SH_SAPGUI_FONTSIZE_SWITCH", "Sh161d");
        public static NwbcTextID SH_SAPGUI_OKCODE_SWITCH = new NwbcTextID("SH_SAPGUI_OKCODE_SWITCH", "Sh161e");
        public static NwbcTextID SH_SAPGUI_OKCODE_INFO = new NwbcTextID("SH_SAPGUI_OKCODE_INFO", "Sh161f");
        public static NwbcTextID SH_SAPGUI_KEEP_THEME = new NwbcTextID("SH_SAPGUI_KEEP_THEME", "Sh161g");
        public static NwbcTextID SH_SAPGUI_KEEP_THEME_INFO = new NwbcTextID("SH_SAPGUI_KEEP_THEME_INFO", "Sh161h");

		public static NwbcTextID SH_MERGE_GUI_TOOLBAR = new NwbcTextID("SH_MERGE_GUI_TOOLBAR", "Sh161i");
		public static NwbcTextID SH_SAPGUI_MERGE_GUI_TOOLBAR_INFO = new NwbcTextID("SH_SAPGUI_MERGE_GUI_TOOLBAR_INFO", "Sh161j");

		public static NwbcTextID SH_SHOW_GUI_CAPTION = new NwbcTextID("SH_SHOW_GUI_CAPTION", "Sh161k");
		public static NwbcTextID SH_SHOW_GUI_CAPTION_INFO = new NwbcTextID("SH_SHOW_GUI_CAPTION_INFO", "Sh161l");

        public static NwbcTextID SH_NO_CONTENT_HEADER = new NwbcTextID("SH_NO_CONTENT_HEADER", "Sh162");
        public static NwbcTextID SH_NO_USER_MENU_HEADER = new NwbcTextID("SH_NO_USER_MENU_HEADER", "Sh162a");
        public static NwbcTextID SH_NO_CONTENT_TEXT = new NwbcTextID("SH_NO_CONTENT_TEXT", "Sh163");
        public static NwbcTextID SH_NO_USER_MENU_TEXT = new NwbcTextID("SH_NO_USER_MENU_TEXT", "Sh163a");
        public static NwbcTextID SH_NO_CONTENT_DETAILS = new NwbcTextID("SH_NO_CONTENT_DETAILS", "Sh163b");
        public static NwbcTextID SH_SAPGUI_SESSION_DESTROYED = new NwbcTextID("SH_SAPGUI_SESSION_DESTROYED", "Sh164");
        public static NwbcTextID SH_SAPGUI_SESSION_CREATE_FAILED = new NwbcTextID("SH_SAPGUI_SESSION_CREATE_FAILED", "Sh164b");
        public static NwbcTextID SH_TEST_IN_BROWSER_BUTTON = new NwbcTextID("SH_TEST_IN_BROWSER_BUTTON", "Sh165");
        public static NwbcTextID SH_PROXY_USER_PWD_NEEDED = new NwbcTextID("SH_PROXY_USER_PWD_NEEDED", "Sh166");

        public static NwbcTextID SH_USER = new NwbcTextID("SH_USER", "Sh167");
        public static NwbcTextID SH_USER_MENU = new NwbcTextID("SH_USER_MENU", "Sh167a");
        public static NwbcTextID SH_CLIENT_MENU = new NwbcTextID("SH_CLIENT_MENU", "Sh167b");
        public static NwbcTextID SH_SYSTEM_MENU = new NwbcTextID("SH_SYSTEM_MENU", "Sh167c");
        public static NwbcTextID SH_LANGUAGE_MENU = new NwbcTextID("SH_LANGUAGE_MENU", "Sh167d");

        public static NwbcTextID SH_PASSWORD = new NwbcTextID("SH_PASSWORD", "Sh168");

        public static NwbcTextID SH_NAVIGATE = new NwbcTextID("SH_NAVIGATE", "Sh169");

        public static NwbcTextID SH_SEARCH_URL_PARAMETER_WARNING = new NwbcTextID("SH_SEARCH_URL_PARAMETER_WARNING", "Sh170");
		public static NwbcTextID SH_URL_INVALID = new NwbcTextID("SH_URL_INVALID", "Sh171");
		public static NwbcTextID SH_URL_EMPTY = new NwbcTextID("SH_URL_EMPTY", "Sh171a");
        public static NwbcTextID SH_PROTOCOLTYPE_NOT_SUPPORTED = new NwbcTextID("SH_PROTOCOLTYPE_NOT_SUPPORTED", "Sh172");
		public static NwbcTextID SH_PROTOCOL_MISSING = new NwbcTextID("SH_PROTOCOL_MISSING", "Sh173");
		public static NwbcTextID SH_PROTOCOL_RANGE = new NwbcTextID("SH_PROTOCOL_RANGE", "Sh174");
		public static NwbcTextID SH_CONNECTION_PATH = new NwbcTextID("SH_CONNECTION_PATH", "Sh175");
		public static NwbcTextID SH_URLQUERY_WARNING = new NwbcTextID("SH_URLQUERY_WARNING", "Sh176");

        public static NwbcTextID SH_NWBC1_URL = new NwbcTextID("SH_NWBC1_URL", "Sh177");

		public static NwbcTextID SH_SPEEDBAR_NAVIGATE_TO_WEB = new NwbcTextID("SH_SPEEDBAR_NAVIGATE_TO_WEB", "Sh180");
        public static NwbcTextID SH_SPEEDBAR_SEARCH_IN = new NwbcTextID("SH_SPEEDBAR_SEARCH_IN", "Sh181");
        public static NwbcTextID SH_SPEEDBAR_SEARCH_WITH = new NwbcTextID("SH_SPEEDBAR_SEARCH_WITH", "Sh181b");
        public static NwbcTextID SH_FAVORITES_AND_RECENTS = new NwbcTextID("SH_FAVORITES_AND_RECENTS", "Sh181c");
        public static NwbcTextID SH_STANDARD_NAVIGATION_ITEMS = new NwbcTextID("SH_STANDARD_NAVIGATION_ITEMS", "Sh181d");
		public static NwbcTextID SH_TRANSACTIONS = new NwbcTextID("SH_TRANSACTIONS", "Sh181e");
		public static NwbcTextID SH_TRANSACTIONS_APPLICATIONS = new NwbcTextID("SH_TRANSACTIONS_APPLICATIONS", "Sh181e2");
		public static NwbcTextID SH_TRANSACTIONS_APPLICATIONS_IN = new NwbcTextID("SH_TRANSACTIONS_APPLICATIONS_IN", "Sh181e3");
		public static NwbcTextID SH_WEBDYNPROAPPS = new NwbcTextID("SH_WEBDYNPROAPPS", "Sh181f");
        public static NwbcTextID SH_OTHER_SUGGESTIONS = new NwbcTextID("SH_OTHER_SUGGESTIONS", "Sh181f2");
		public static NwbcTextID SH_SPEEDBAR_MORE_ITEMS = new NwbcTextID("SH_SPEEDBAR_MORE_ITEMS", "Sh181g");
		public static NwbcTextID SH_SPEEDBAR_X_MORE_ITEMS = new NwbcTextID("SH_SPEEDBAR_X_MORE_ITEMS", "Sh181h");
		public static NwbcTextID SH_INPUT_INVALID_TITLE = new NwbcTextID("SH_INPUT_INVALID_TITLE", "Sh181i");
		public static NwbcTextID SH_INPUT_INVALID_TEXT = new NwbcTextID("SH_INPUT_INVALID_TEXT", "Sh181j");

        public static NwbcTextID SH_MAX_WDA_SESSIONS = new NwbcTextID("SH_MAX_WDA_SESSIONS", "Sh182a");
		public static NwbcTextID SH_MAX_WDA_SESSIONS_MSG = new NwbcTextID("SH_MAX_WDA_SESSIONS_MSG", "Sh182b");
        public static NwbcTextID SH_MAX_SAPGUI_SESSIONS_MSG = new NwbcTextID("SH_MAX_SAPGUI_SESSIONS_MSG", "Sh182c");

		/// <summary>
		/// The hyphen in "Sh182-2a" is part of the translation ID and is kept as is; the class puts
		/// no character rules on either ID.
		/// </summary>
		public static NwbcTextID SH_IDLE_MESSAGE = new NwbcTextID("SH_IDLE_MESSAGE", "Sh182-2a");
        public static NwbcTextID SH_MINUTES = new NwbcTextID("SH_MINUTES", "Sh182-2b");
        public static NwbcTextID SH_SECONDS = new NwbcTextID("SH_SECONDS", "Sh182-2c");
        public static NwbcTextID SH_CLOSE_SESSION = new NwbcTextID("SH_CLOSE_SESSION", "Sh182-2d");
        public static NwbcTextID SH_VIEW_SESSION = new NwbcTextID("SH_VIEW_SESSION", "Sh182-2e");
        public static NwbcTextID SH_IGNORE_IDLE = new NwbcTextID("SH_IGNORE_IDLE", "Sh182-2f");
        public static NwbcTextID SH_CONNECTION_TIMEOUT = new NwbcTextID("SH_CONNECTION_TIMEOUT", "Sh182-2g");
		public static NwbcTextID SH_CONNECTION_TIMEOUT_TEXT = new NwbcTextID("SH_CONNECTION_TIMEOUT_TEXT", "Sh182-2h");
        /// <summary>
        /// The code ID has a lower-case l in "ClOSE". Because the comparer is case-sensitive,
        /// Get("SH_CONNECTION_CLOSE") returns null, and only "SH_CONNECTION_ClOSE" finds this
        /// entry.
        /// </summary>
        public static NwbcTextID SH_CONNECTION_ClOSE = new NwbcTextID("SH_CONNECTION_ClOSE", "Sh182-2i");
        public static NwbcTextID SH_CONNECTION_RESTART = new NwbcTextID("SH_CONNECTION_RESTART", "Sh182-2j");

        /// <summary>
        /// SH_SECURITY_WARNING, holding "Sh182", is registered after the "Sh182-2a" to "Sh182-2j"
        /// entries above; the dictionary is keyed by code ID, so the order does not matter.
        /// </summary>
        public static NwbcTextID SH_SECURITY_WARNING = new NwbcTextID("SH_SECURITY_WARNING", "Sh182");
		public static NwbcTextID SH_SECURITY_WARNING_MSG = new NwbcTextID("SH_SECURITY_WARNING_MSG", "Sh183");
		public static NwbcTextID SH_SECURITY_TEMPCONN_BLOCKED = new NwbcTextID("SH_SECURITY_TEMPCONN_BLOCKED", "Sh183a");
		public static NwbcTextID SH_SECURITY_TEMPCONN_ADMINBLOCKED = new NwbcTextID("SH_SECURITY_TEMPCONN_ADMINBLOCKED", "Sh183a2");
		public static NwbcTextID SH_SECURITY_API_BLOCKED = new NwbcTextID("SH_SECURITY_API_BLOCKED", "Sh183a3");
		public static NwbcTextID SH_SECURITY_IEZONEBLOCKED_MSG = new NwbcTextID("SH_SECURITY_IEZONEBLOCKED_MSG", "Sh183a4");

        public static NwbcTextID SH_SECURITY_LOGON_INFO = new NwbcTextID("SH_SECURITY_LOGON_INFO", "Sh183b");

        public static NwbcTextID SH_REMEMBER_CHOICE_SESSION = new NwbcTextID("SH_REMEMBER_CHOICE_SESSION", "Sh183c");
        public static NwbcTextID SH_REMEMBER_CHOICE_PERMANENTLY = new NwbcTextID("SH_REMEMBER_CHOICE_PERMANENTLY", "Sh183d");
        public static NwbcTextID SH_DO_NOT_SHOW_AGAIN_SESSION = new NwbcTextID("SH_DO_NOT_SHOW_AGAIN_SESSION", "Sh183e");
        public static NwbcTextID SH_DO_NOT_SHOW_AGAIN = new NwbcTextID("SH_DO_NOT_SHOW_AGAIN", "Sh183f");

        public static NwbcTextID SH_SITE_WARNING_MSG = new NwbcTextID("SH_SITE_WARNING_MSG", "Sh183g");
        /// <summary>
        /// Split across two lines but otherwise the same as the one-line form: the initializer
        /// still runs in textual order and registers "SH_ABORT_NAVIGATION_BUTTON".
        /// </summary>
        public static NwbcTextID SH_ABORT_NAVIGATION_BUTTON =
            new NwbcTextID("SH_ABORT_NAVIGATION_BUTTON", "Sh183h");
        public static NwbcTextID SH_IGNORE_AND_CONTINUE_BUTTON =
            new NwbcTextID("SH_IGNORE_AND_CONTINUE_BUTTON", "Sh183i");

        public static NwbcTextID SH_LAUNCH_APP_PROTOCOL_TITLE =
            new NwbcTextID("SH_LAUNCH_APP_PROTOCOL_TITLE", "Sh183j");
        public static NwbcTextID SH_LAUNCH_APP_PROTOCOL_MSG =
            new NwbcTextID("SH_LAUNCH_APP_PROTOCOL_MSG", "Sh183k");
        public static NwbcTextID SH_LAUNCH_APP_BUTTON = new NwbcTextID("SH_LAUNCH_APP_BUTTON", "Sh183l");
        public static NwbcTextID SH_DO_NOTHING_BUTTON = new NwbcTextID("SH_DO_NOTHING_BUTTON", "Sh183m");
		public static NwbcTextID SH_SECURITY_INVALID_WHITELIST = new NwbcTextID("SH_SECURITY_INVALID_WHITELIST", "Sh184");
		public static NwbcTextID SH_BUTTON_REJECT = new NwbcTextID("SH_BUTTON_REJECT", "Sh185");
		public static NwbcTextID SH_BUTTON_ALLOW = new NwbcTextID("SH_BUTTON_ALLOW", "Sh186");

		public static NwbcTextID SH_COMMAND_TOGGLE_NAVI = new NwbcTextID("SH_COMMAND_TOGGLE_NAVI", "Sh187");
		public static NwbcTextID SH_COMMAND_NEXT_GROUP = new NwbcTextID("SH_COMMAND_NEXT_GROUP", "Sh188");
		public static NwbcTextID SH_COMMAND_PREVIOUS_GROUP = new NwbcTextID("SH_COMMAND_PREVIOUS_GROUP", "Sh189");
		public static NwbcTextID SH_COMMAND_SWITCH_SHELL_CANVAS = new NwbcTextID("SH_COMMAND_SWITCH_SHELL_CANVAS", "Sh190");
		public static NwbcTextID SH_COMMAND_FOCUS_CANVAS = new NwbcTextID("SH_COMMAND_FOCUS_CANVAS", "Sh190a");
		public static NwbcTextID SH_COMMAND_FOCUS_SIDEPANEL = new NwbcTextID("SH_COMMAND_FOCUS_SIDEPANEL", "Sh190b");
		public static NwbcTextID SH_COMMAND_FOCUS_TABS = new NwbcTextID("SH_COMMAND_FOCUS_TABS", "Sh190c");
		public static NwbcTextID SH_COMMAND_FOCUS_LEFTPANEL = new NwbcTextID("SH_COMMAND_FOCUS_LEFTPANEL", "Sh190d");
		public static NwbcTextID SH_COMMAND_NAVIGATE_BACKWARDS = new NwbcTextID("SH_COMMAND_NAVIGATE_BACKWARDS", "Sh190e");

		public static NwbcTextID SH_SHOW_SHORTCUTS = new NwbcTextID("SH_SHOW_SHORTCUTS", "Sh191");
		public static NwbcTextID SH_TITLE_SHORTCUTS = new NwbcTextID("SH_TITLE_SHORTCUTS", "Sh191a");
		public static NwbcTextID SH_TITLE_CHANGE_TAB_ICON = new NwbcTextID("SH_TITLE_CHANGE_TAB_ICON", "Sh191b");
		public static NwbcTextID SH_TITLE_EDIT_SHORTCUT_FAILED = new NwbcTextID("SH_TITLE_EDIT_SHORTCUT_FAILED", "Sh191c");
		public static NwbcTextID SH_TITLE_MODIFY_SHORTCUT = new NwbcTextID("SH_TITLE_MODIFY_SHORTCUT", "Sh191d");
		public static NwbcTextID SH_LABEL_SELECTED_SHORTCUT = new NwbcTextID("SH_LABEL_SELECTED_SHORTCUT", "Sh191e");
		public static NwbcTextID SH_LABEL_KEY_GESTURE = new NwbcTextID("SH_LABEL_KEY_GESTURE", "Sh191f");
		public static NwbcTextID SH_MESSAGE_SHORTCUT_ALREADY_USED = new NwbcTextID("SH_MESSAGE_SHORTCUT_ALREADY_USED", "Sh191g");
		public static NwbcTextID SH_EDIT_SHORTCUT_TOOLTIP = new NwbcTextID("SH_EDIT_SHORTCUT_TOOLTIP", "Sh191h");
		public static NwbcTextID SH_MODIFY_SHORTCUT_HOWTO = new NwbcTextID("SH_MODIFY_SHORTCUT_HOWTO", "Sh191i");
		public static NwbcTextID SH_MODIFY_SHORTCUT_NOTVALID = new NwbcTextID("SH_MODIFY_SHORTCUT_NOTVALID", "Sh191j");
		public static NwbcTextID SH_DEFAULT_SHORTCUT = new NwbcTextID("SH_DEFAULT_SHORTCUT", "Sh191k");
		public static NwbcTextID SH_RESET_ALL_SHORTCUTS = new NwbcTextID("SH_RESET_ALL_SHORTCUTS", "Sh191l");
		public static NwbcTextID SH_MESSAGE_RESET_SHORTCUTS = new NwbcTextID("SH_MESSAGE_RESET_SHORTCUTS", "Sh191m");

		public static NwbcTextID SH_TODO_DUMMY_ID = new NwbcTextID("SH_TODO_DUMMY_ID", "Sh192");
		public static NwbcTextID SH_TOP_LEVEL_NAVI = new NwbcTextID("SH_TOP_LEVEL_NAVI", "Sh193");
		public static NwbcTextID SH_BUTTON_ALWAYSALLOW	= new NwbcTextID("SH_BUTTON_ALWAYSALLOW", "Sh196");

		public static NwbcTextID SH_SCRIPT_SECURITY_WARNING = new NwbcTextID("SH_SCRIPT_SECURITY_WARNING", "Sh199");

		public static NwbcTextID SH_NAVIGATION_CANCELED_TITLE = new NwbcTextID("SH_NAVIGATION_CANCELED_TITLE", "Sh200");
		public static NwbcTextID SH_NAVIGATION_CANCELED_MESSAGE = new NwbcTextID("SH_NAVIGATION_CANCELED_MESSAGE", "Sh201");

		public static NwbcTextID SH_SAPGUI_TOO_OLD = new NwbcTextID("SH_SAPGUI_TOO_OLD", "Sh202b");
		public static NwbcTextID SH_SAPGUI_NOT_INSTALLED = new NwbcTextID("SH_SAPGUI_NOT_INSTALLED", "Sh203");

        /// <summary>
        /// Translation IDs need not follow the Sh-plus-number shape: "ShRelLinks" is accepted and
        /// returned like any other.
        /// </summary>
        public static NwbcTextID TXTID_RELATED_LINKS = new NwbcTextID("TXTID_RELATED_LINKS", "ShRelLinks");
        public static NwbcTextID TXTID_SERVICES = new NwbcTextID("TXTID_SERVICES", "ShServices");

        public static NwbcTextID SH_INFO_SAPLOGON = new NwbcTextID("SH_INFO_SAPLOGON", "Sh204");
        public static NwbcTextID SH_WARNING_SAPLOGON_OPT = new NwbcTextID("SH_WARNING_SAPLOGON_OPT", "Sh205");
        public static NwbcTextID SH_WARNING_SAPLOGON_MATCHING = new NwbcTextID("SH_WARNING_SAPLOGON_MATCHING", "Sh206");

        public static NwbcTextID SH_EDIT_BUTTON = new NwbcTextID("SH_EDIT_BUTTON", "Sh207");
        public static NwbcTextID SH_SHORTCUTS_USED_ALREADY = new NwbcTextID("SH_SHORTCUTS_USED_ALREADY", "Sh208");
        public static NwbcTextID SH_SHOW_SYSSTAT_BUTTON = new NwbcTextID("SH_SHOW_SYSSTAT_BUTTON", "Sh209");

        public static NwbcTextID SH_CONNECTION_SELECTION_DIALOG_NAME = new NwbcTextID("SH_CONNECTION_SELECTION_DIALOG_NAME", "Sh210");
        public static NwbcTextID SH_CONNECTION_SELECTION_DIALOG_TITLE = new NwbcTextID("SH_CONNECTION_SELECTION_DIALOG_TITLE", "Sh210a");
        public static NwbcTextID SH_CONNECTION_SELECTION_DIALOG_SERVER = new NwbcTextID("SH_CONNECTION_SELECTION_DIALOG_SERVER", "Sh218");
        public static NwbcTextID SH_CONNECTION_SELECTION_DIALOG_DESCRIPTION = new NwbcTextID("SH_CONNECTION_SELECTION_DIALOG_DESCRIPTION", "Sh219");
        public static NwbcTextID SH_CONNECTION_SELECTION_DIALOG_COMMENT = new NwbcTextID("SH_CONNECTION_SELECTION_DIALOG_COMMENT", "Sh219a");
        public static NwbcTextID SH_CONNECTION_SELECTION_DIALOG_ASCENDING = new NwbcTextID("SH_CONNECTION_SELECTION_DIALOG_ASCENDING", "Sh219b");
        public static NwbcTextID SH_CONNECTION_SELECTION_DIALOG_DESCENDING = new NwbcTextID("SH_CONNECTION_SELECTION_DIALOG_DESCENDING", "Sh219c");
        public static NwbcTextID SH_CONNECTION_SELECTION_DIALOG_HOWTOSORT = new NwbcTextID("SH_CONNECTION_SELECTION_DIALOG_HOWTOSORT", "Sh219d");

        public static NwbcTextID SH_COCKPIT_ERROR = new NwbcTextID("SH_COCKPIT_ERROR", "Sh220");

        // Connection Pool Settings Dialog
        public static NwbcTextID SH_ADD_SYSTEM_DIALOG_TITLE  = new NwbcTextID("SH_ADD_SYSTEM_DIALOG_TITLE", "Sh223");
        public static NwbcTextID SH_MODIFY_SYSTEM_DIALOG_TITLE = new NwbcTextID("SH_MODIFY_SYSTEM_DIALOG_TITLE", "Sh224");
        public static NwbcTextID SH_COPY_SYSTEM_DIALOG_TITLE   = new NwbcTextID("SH_COPY_SYSTEM_DIALOG_TITLE", "Sh225");

		public static NwbcTextID SH_RESTRICTED_COMMAND = new NwbcTextID("SH_RESTRICTED_COMMAND", "Sh220a");

        public static NwbcTextID SH_INVALID_URL_TITLE = new NwbcTextID("SH_INVALID_URL_TITLE", "Sh221");
        public static NwbcTextID SH_INVALID_URL_MSG = new NwbcTextID("SH_INVALID_URL_MSG", "Sh222");
        public static NwbcTextID SH_INTENT_NOT_RESOLVABLE = new NwbcTextID("SH_INTENT_NOT_RESOLVABLE", "Sh222a");
        /// <summary>
        /// ToString gives "SH_TUTORIAL_WINDOWMANAGER_TITEL -&gt; SH226a". The translation ID keeps
        /// its capital H, because the class never normalizes case, and the code ID must be passed
        /// to Get with the spelling shown.
        /// </summary>
        public static NwbcTextID SH_TUTORIAL_WINDOWMANAGER_TITEL = new NwbcTextID("SH_TUTORIAL_WINDOWMANAGER_TITEL", "SH226a");

        public static NwbcTextID SH_CMX_SAPLABEL = new NwbcTextID("SH_CMX_SAPLABEL", "Sh234");
        public static NwbcTextID SH_CMX_SEARCH = new NwbcTextID("SH_CMX_SEARCH", "Sh235");
        public static NwbcTextID SH_CMX_CONTACTS = new NwbcTextID("SH_CMX_CONTACTS", "Sh236");
        public static NwbcTextID SH_CMX_DESKTOPSEARCH = new NwbcTextID("SH_CMX_DESKTOPSEARCH", "Sh237");


        public static NwbcTextID SH_CONFIG_MANDATORY_FIELDS= new NwbcTextID("SH_CONFIG_MANDATORY_FIELDS", "Sh241");
        public static NwbcTextID SH_TAB_CONTEXTMENU_WINDOW  = new NwbcTextID("SH_TAB_CONTEXTMENU_WINDOW", "Sh242");
        public static NwbcTextID SH_TAB_CONTEXTMENU_TAB = new NwbcTextID("SH_TAB_CONTEXTMENU_TAB", "Sh242a");

        public static NwbcTextID SH_TAB_CONTEXTMENU_ICON = new NwbcTextID("SH_TAB_CONTEXTMENU_ICON", "Sh243");
        public static NwbcTextID SH_TAB_CONTEXTMENU_EDIT_TITLE = new NwbcTextID("SH_TAB_CONTEXTMENU_EDIT_TITLE", "Sh243a");

        public static NwbcTextID SH_CONFIG_SUPPORT_TAB  = new NwbcTextID("SH_CONFIG_SUPPORT_TAB", "Sh244");
        public static NwbcTextID SH_CONFIG_SPROVIDERS_TAB = new NwbcTextID("SH_CONFIG_SPROVIDERS_TAB", "Sh245");
        public static NwbcTextID SH_CONFIG_PERSONALIZE_TAB  = new NwbcTextID("SH_CONFIG_PERSONALIZE_TAB", "Sh246");
        public static NwbcTextID SH_CONFIG_SIDEPANEL_TAB    = new NwbcTextID("SH_CONFIG_SIDEPANEL_TAB", "Sh247");

        public static NwbcTextID SH_MANDATORY_FIELDS_TITLE = new NwbcTextID("SH_MANDATORY_FIELDS_TITLE", "Sh249");
        public static NwbcTextID SH_HELP_TOOLS = new NwbcTextID("SH_HELP_TOOLS", "Sh250");
        
        public static NwbcTextID SH_HELP_TOOLS_PROPERTY_COLLECTOR = new NwbcTextID("SH_HELP_TOOLS_PROPERTY_COLLECTOR", "Sh250a");
        public static NwbcTextID SH_SIDEPANEL_CONNECT = new NwbcTextID("SH_SIDEPANEL_CONNECT", "Sh251");
        public static NwbcTextID SH_SIDEPANEL_CONNECT2 = new NwbcTextID("SH_SIDEPANEL_CONNECT2", "Sh251b");
        public static NwbcTextID SH_SIDEPANEL_PIN = new NwbcTextID("SH_SIDEPANEL_PIN", "Sh251a");
        public static NwbcTextID SH_SIDEPANEL_UNPIN = new NwbcTextID("SH_SIDEPANEL_UNPIN", "Sh252a");
        public static NwbcTextID SH_SIDEPANEL_DISCONNECT = new NwbcTextID("SH_SIDEPANEL_DISCONNECT", "Sh252");
        public static NwbcTextID SH_SIDEPANEL_DISCONNECT2 = new NwbcTextID("SH_SIDEPANEL_DISCONNECT2", "Sh252b");
        public static NwbcTextID SH_SIDEPANEL_REFRESH = new NwbcTextID("SH_SIDEPANEL_REFRESH", "Sh253");
        public static NwbcTextID SH_SIDEPANEL_REFRESH2 = new NwbcTextID("SH_SIDEPANEL_REFRESH2", "Sh253a");
        public static NwbcTextID SH_SIDEPANEL_CLOSED_INFO = new NwbcTextID("SH_SIDEPANEL_CLOSED_INFO", "Sh254");
        public static NwbcTextID SH_SIDEPANEL_CLOSED_HEADER = new NwbcTextID("SH_SIDEPANEL_CLOSED_HEADER", "Sh255");
        public static NwbcTextID SH_SIDEPANEL_COLLAPSE = new NwbcTextID("SH_SIDEPANEL_COLLAPSE", "Sh255a");
        public static NwbcTextID SH_SIDEPANEL_EXPAND = new NwbcTextID("SH_SIDEPANEL_EXPAND", "Sh255b");
        public static NwbcTextID SH_OPENFIND_COMMAND = new NwbcTextID("SH_OPENFIND_COMMAND", "Sh255c");

        public static NwbcTextID SH_SECURITY_RESTRICTION = new NwbcTextID("SH_SECURITY_RESTRICTION", "Sh256");
		public static NwbcTextID SH_SECURITY_NON_HTTP_URL  = new NwbcTextID("SH_SECURITY_NON_HTTP_URL", "Sh257");

		public static NwbcTextID SH_REMOTEOPTIONS_FAILED_TITLE  = new NwbcTextID("SH_REMOTEOPTIONS_FAILED_TITLE", "Sh258");
		public static NwbcTextID SH_REMOTEOPTIONS_FAILED_MSG  = new NwbcTextID("SH_REMOTEOPTIONS_FAILED_MSG", "Sh259");
		public static NwbcTextID SH_REMOTEOPTIONS_UNAVAILABLE  = new NwbcTextID("SH_REMOTEOPTIONS_UNAVAILABLE", "Sh260");
		public static NwbcTextID SH_CONFIGFILE_ACCESSDENIES = new NwbcTextID("SH_CONFIGFILE_ACCESSDENIES", "Sh261");
		public static NwbcTextID SH_LANDSCAPEFILE_ACCESSDENIES = new NwbcTextID("SH_LANDSCAPEFILE_ACCESSDENIES", "Sh261a");

		public static NwbcTextID SH_CLOSE_TAB_QUESTION = new NwbcTextID("SH_CLOSE_TAB_QUESTION", "Sh262");
		
        public static NwbcTextID SH_CLOSE_TAB_QUESTION_EXIT = new NwbcTextID("SH_CLOSE_TAB_QUESTION_EXIT", "Sh262b");
        public static NwbcTextID SH_CLOSE_LASTTAB_QUESTION_EXIT = new NwbcTextID("SH_CLOSE_LASTTAB_QUESTION_EXIT", "Sh262c");

        public static NwbcTextID SH_EXIT_BUTTON = new NwbcTextID("SH_EXIT_BUTTON", "Sh262d");
		public static NwbcTextID SH_CLOSE_CURRENT_TAB_BUTTON = new NwbcTextID("SH_CLOSE_CURRENT_TAB_BUTTON", "Sh263");
        
        public static NwbcTextID SH_MESSAGE_TYPE_ERROR   = new NwbcTextID("SH_MESSAGE_TYPE_ERROR", "Sh263a");
        public static NwbcTextID SH_MESSAGE_TYPE_WARNING = new NwbcTextID("SH_MESSAGE_TYPE_WARNING", "Sh263b");
        public static NwbcTextID SH_MESSAGE_TYPE_INFO    = new NwbcTextID("SH_MESSAGE_TYPE_INFO", "Sh263c");

        public static NwbcTextID SH_CLOSE_ALL_TABS_BUTTON = new NwbcTextID("SH_CLOSE_ALL_TABS_BUTTON", "Sh264");
        public static NwbcTextID SH_CLOSE_TAB             = new NwbcTextID("SH_CLOSE_TAB", "Sh264a");
        public static NwbcTextID SH_SELECT_TAB            = new NwbcTextID("SH_SELECT_TAB", "Sh264b");
        public static NwbcTextID SH_ADD_TAB               = new NwbcTextID("SH_ADD_TAB", "Sh264c");
        public static NwbcTextID SH_REFRESH_TAB           = new NwbcTextID("SH_REFRESH_TAB", "Sh264d");
        public static NwbcTextID SH_SWITCH_NEXT_TAB       = new NwbcTextID("SH_SWITCH_NEXT_TAB", "Sh264e");
        public static NwbcTextID SH_SWITCH_PREVIOUS_TAB   = new NwbcTextID("SH_SWITCH_PREVIOUS_TAB", "Sh264f");
        public static NwbcTextID SH_CLOSE_OTHER_TABS      = new NwbcTextID("SH_CLOSE_OTHER_TABS", "Sh264g");
        public static NwbcTextID SH_STOP_TRANSACTION      = new NwbcTextID("SH_STOP_TRANSACTION", "Sh264h");
        public static NwbcTextID SH_CREATE_SUPPORT_MESSAGE = new NwbcTextID("SH_CREATE_SUPPORT_MESSAGE", "Sh264i");

        public static NwbcTextID SH_INDEX_PAGE = new NwbcTextID("SH_INDEX_PAGE", "Sh265");
        public static NwbcTextID SH_NEWTAB_PAGE = new NwbcTextID("SH_NEWTAB_PAGE", "Sh266");

        public static NwbcTextID SH_PIN_TAB   = new NwbcTextID("SH_PIN_TAB", "Sh266a");
        public static NwbcTextID SH_UNPIN_TAB = new NwbcTextID("SH_UNPIN_TAB", "Sh266b");

        public static NwbcTextID SH_LIST_ALL_TABS = new NwbcTextID("SH_LIST_ALL_TABS", "Sh266c");

        public static NwbcTextID SH_MOVE_TAB_LEFT = new NwbcTextID("SH_MOVE_TAB_LEFT", "Sh266d");
        public static NwbcTextID SH_MOVE_TAB_RIGHT = new NwbcTextID("SH_MOVE_TAB_RIGHT", "Sh266e");
        public static NwbcTextID SH_MOVE_TAB_NEW_WINDOW = new NwbcTextID("SH_MOVE_TAB_NEW_WINDOW", "Sh266f");
        public static NwbcTextID SH_CHANGE_TAB_ICON = new NwbcTextID("SH_CHANGE_TAB_ICON", "Sh266g");
        public static NwbcTextID SH_ICON = new NwbcTextID("SH_ICON", "Sh266h");

        public static NwbcTextID SH_SEARCH_INITIAL_TEXT = new NwbcTextID("SH_SEARCH_INITIAL_TEXT", "Sh267");
        public static NwbcTextID SH_SEARCH_INITIAL_TEXT2 = new NwbcTextID("SH_SEARCH_INITIAL_TEXT2", "Sh267a");
        public static NwbcTextID SH_SEARCH_INITIAL_TEXT3 = new NwbcTextID("SH_SEARCH_INITIAL_TEXT3", "Sh267b");
		/// <summary>
		/// "SH267c" is kept with its upper-case H, unlike "Sh267b" just above. The class stores
		/// both as given and never compares them.
		/// </summary>
		public static NwbcTextID SH_SEARCH_COUNT = new NwbcTextID("SH_SEARCH_COUNT", "SH267c");

        public static NwbcTextID SH_WINDOW_CLOSE = new NwbcTextID("SH_WINDOW_CLOSE", "Sh268a");
        public static NwbcTextID SH_WINDOW_RESTORE = new NwbcTextID("SH_WINDOW_RESTORE", "Sh268b");
        public static NwbcTextID SH_WINDOW_MINIMIZE = new NwbcTextID("SH_WINDOW_MINIMIZE", "Sh268c");
        public static NwbcTextID SH_WINDOW_MAXIMIZE = new NwbcTextID("SH_WINDOW_MAXIMIZE", "Sh268d");

        public static NwbcTextID SH_FALLBACK_WEBGUI_TEXT = new NwbcTextID("SH_FALLBACK_WEBGUI_TEXT", "Sh271");
        public static NwbcTextID SH_SHOW_NOTE_BUTTON = new NwbcTextID("SH_SHOW_NOTE_BUTTON", "Sh272");

		public static NwbcTextID SH_SELECT_NWBC_VERSION = new NwbcTextID("SH_SELECT_NWBC_VERSION", "Sh273");
		public static NwbcTextID SH_SELECTED_TREE_ITEM = new NwbcTextID("SH_SELECTED_TREE_ITEM", "Sh273a");

		public static NwbcTextID SH_ANNOUNCE_DYNAMIC_SEARCHPROV_TIT = new NwbcTextID("SH_ANNOUNCE_DYNAMIC_SEARCHPROV_TIT", "Sh274");
		public static NwbcTextID SH_ANNOUNCE_DYNAMIC_SEARCHPROV_MSG = new NwbcTextID("SH_ANNOUNCE_DYNAMIC_SEARCHPROV_MSG", "Sh275");

		public static NwbcTextID SH_OPENNAVIPANEL  = new NwbcTextID("SH_OPENNAVIPANEL", "Sh276");
		public static NwbcTextID SH_CLOSENAVIPANEL = new NwbcTextID("SH_CLOSENAVIPANEL", "Sh277");

		public static NwbcTextID SH_OPENFAVPANEL   = new NwbcTextID("SH_OPENFAVPANEL", "Sh278");
		public static NwbcTextID SH_CLOSEFAVPANEL  = new NwbcTextID("SH_CLOSEFAVPANEL", "Sh279");

		public static NwbcTextID SH_OPENSYSINFO   = new NwbcTextID("SH_OPENSYSINFO", "Sh278a");
		public static NwbcTextID SH_CLOSESYSINFO  = new NwbcTextID("SH_CLOSESYSINFO", "Sh279a");
		public static NwbcTextID SH_SHOWSYSINFO   = new NwbcTextID("SH_SHOWSYSINFO", "Sh279c");

        public static NwbcTextID SH_FINDLABELTEXT       = new NwbcTextID("SH_FINDLABELTEXT", "Sh279d");
        public static NwbcTextID SH_FINDINITIALTEXT     = new NwbcTextID("SH_FINDINITIALTEXT", "Sh279e");
        public static NwbcTextID SH_FINDNEXT            = new NwbcTextID("SH_FINDNEXT", "Sh279f");
        public static NwbcTextID SH_FINDPREVIOUS        = new NwbcTextID("SH_FINDPREVIOUS", "Sh279g");
        public static NwbcTextID SH_CLOSE_FIND          = new NwbcTextID("SH_CLOSE_FIND", "Sh279h");
        public static NwbcTextID SH_FIND_NO_RESULTS     = new NwbcTextID("SH_FIND_NO_RESULTS", "Sh279i");
        public static NwbcTextID SH_FIND_MATCH_CASE     = new NwbcTextID("SH_FIND_MATCH_CASE", "Sh279j");
        public static NwbcTextID SH_FIND_WHOLE_WORD     = new NwbcTextID("SH_FIND_WHOLE_WORD", "Sh279k");
        public static NwbcTextID SH_FIND_HIGHLIGHT_ALL  = new NwbcTextID("SH_FIND_HIGHLIGHT_ALL", "Sh279l");

        public static NwbcTextID SH_SNCENABLED   = new NwbcTextID("SH_SNCENABLED", "Sh278b");
        public static NwbcTextID SH_SNCDISABLED  = new NwbcTextID("SH_SNCDISABLED", "Sh279b");


		public static NwbcTextID SH_LINKCOLLECTIONS_TITLE  = new NwbcTextID("SH_LINKCOLLECTIONS_TITLE", "Sh280");
		public static NwbcTextID SH_LEFTSPLITTER  = new NwbcTextID("SH_LEFTSPLITTER", "Sh281");
		public static NwbcTextID SH_RIGHTSPLITTER  = new NwbcTextID("SH_RIGHTSPLITTER", "Sh282");
		
		public static NwbcTextID SH_REFRESH_CVS_AFT_RELOAD  = new NwbcTextID("SH_REFRESH_CVS_AFT_RELOAD", "Sh283");
        
		public static NwbcTextID SH_REFRESH_CVS_AFT_RELOAD_CORRUPT  = new NwbcTextID("SH_REFRESH_CVS_AFT_RELOAD_CORRUPT", "Sh284");
        
		public static NwbcTextID SH_REFRESH_CVS_BEFORE_RELOAD  = new NwbcTextID("SH_REFRESH_CVS_BEFORE_RELOAD", "Sh285");
		public static NwbcTextID SH_UNRESOLVED_FIELD  = new NwbcTextID("SH_UNRESOLVED_FIELD", "Sh286");

        public static NwbcTextID SH_ADD_CUSTOM_SYSTEM  = new NwbcTextID("SH_ADD_CUSTOM_SYSTEM", "Sh287");

        public static NwbcTextID SH_ADD_SAP_LOGON_DESC  = new NwbcTextID("SH_ADD_SAP_LOGON_DESC", "Sh288");
        public static NwbcTextID SH_SNC_LOGON_WITH_SSO  = new NwbcTextID("SH_SNC_LOGON_WITH_SSO", "Sh289");
        public static NwbcTextID SH_SNC_LOGON_WITHOUT_SSO  = new NwbcTextID("SH_SNC_LOGON_WITHOUT_SSO", "Sh290");

		public static NwbcTextID SH_GEN_LOGON_WITH_SSO  = new NwbcTextID("SH_GEN_LOGON_WITH_SSO", "Sh289a");
		public static NwbcTextID SH_GEN_LOGON_WITHOUT_SSO  = new NwbcTextID("SH_GEN_LOGON_WITHOUT_SSO", "Sh290a");

        public static NwbcTextID SH_SNC_LOGON_WITHOUT_SNC_OR_SSO  = new NwbcTextID("SH_SNC_LOGON_WITHOUT_SNC_OR_SSO", "Sh290b");

		public static NwbcTextID SH_PROPERTIES  = new NwbcTextID("SH_PROPERTIES", "Sh291");
		public static NwbcTextID SH_SYSTEM_STATUS  = new NwbcTextID("SH_SYSTEM_STATUS", "Sh291a");
        public static NwbcTextID SH_STATUS = new NwbcTextID("SH_STATUS", "Sh291b");

        public static NwbcTextID SH_SET_DEFAULT_CONN = new NwbcTextID("SH_SET_DEFAULT_CONN", "Sh291c");
        public static NwbcTextID SH_DEFAULT_CONN_TT = new NwbcTextID("SH_DEFAULT_CONN_TT", "Sh291d");
        

		public static NwbcTextID SH_TX_GATHER_CONN_SETTING_TEXT  = new NwbcTextID("SH_TX_GATHER_CONN_SETTING_TEXT", "Sh292");
		public static NwbcTextID SH_TX_PINGING_URLS_TEXT  = new NwbcTextID("SH_TX_PINGING_URLS_TEXT", "Sh293");
		public static NwbcTextID SH_TX_PING_FAILED_TEXT  = new NwbcTextID("SH_TX_PING_FAILED_TEXT", "Sh294");
		public static NwbcTextID SH_NEW_FOLDER  = new NwbcTextID("SH_NEW_FOLDER", "Sh295");
		public static NwbcTextID SH_CREATE_IN	 = new NwbcTextID("SH_CREATE_IN", "Sh296");
		public static NwbcTextID SH_CREATE_FOLDER = new NwbcTextID("SH_CREATE_FOLDER", "Sh297");

        public static NwbcTextID SH_EXPAND_FOLDERS       = new NwbcTextID("SH_EXPAND_FOLDERS", "Sh297a");
        public static NwbcTextID SH_COLLAPSE_FOLDERS     = new NwbcTextID("SH_COLLAPSE_FOLDERS", "Sh297b");

        public static NwbcTextID SH_DEFAULT_FOLDER_NAME = new NwbcTextID("SH_DEFAULT_FOLDER_NAME", "Sh298");
        public static NwbcTextID SH_MOVE_TO_FOLDER		 = new NwbcTextID("SH_MOVE_TO_FOLDER", "Sh299");
		public static NwbcTextID SH_EDIT_FOLDER		   = new NwbcTextID("SH_EDIT_FOLDER", "Sh300");
		public static NwbcTextID SH_SELECTED_CONNECTIONS	   = new NwbcTextID("SH_SELECTED_CONNECTIONS", "Sh301");
        public static NwbcTextID SH_SELECT_WORKSPACE		 = new NwbcTextID("SH_SELECT_WORKSPACE", "Sh302");
		public static NwbcTextID SH_NAME_IS_EMPTY_TEXT		 = new NwbcTextID("SH_NAME_IS_EMPTY_TEXT", "Sh303");
		public static NwbcTextID SH_FOLDERNAME_NOT_UNIQUE_TEXT	 = new NwbcTextID("SH_FOLDERNAME_NOT_UNIQUE_TEXT", "Sh304");
		public static NwbcTextID SH_SAP_EASY_ACCESS			= new NwbcTextID("SH_SAP_EASY_ACCESS", "Sh305");
		public static NwbcTextID SH_SHOWALLWORKSPACES		 	= new NwbcTextID("SH_SHOWALLWORKSPACES", "Sh306");
		public static NwbcTextID SH_WORKSPACES_TT			= new NwbcTextID("SH_WORKSPACES_TT", "Sh306a");
		public static NwbcTextID SH_SELECT_ONE_SYSTEM            = new NwbcTextID("SH_SELECT_ONE_SYSTEM", "Sh307");

        public static NwbcTextID SH_ADMIN_CONFIG_FILE_NAME_EMPTY = new NwbcTextID("SH_ADMIN_CONFIG_FILE_NAME_EMPTY", "Sh308");
        public static NwbcTextID SH_ADMIN_CONFIG_FILE_NOT_EXISTS = new NwbcTextID("SH_ADMIN_CONFIG_FILE_NOT_EXISTS", "Sh309");
        public static NwbcTextID SH_ADMIN_CONFIG_FILE_NAME_INVALID = new NwbcTextID("SH_ADMIN_CONFIG_FILE_NAME_INVALID", "Sh310");
        public static NwbcTextID SH_USER_CONFIG_DIR_NAME_EMPTY = new NwbcTextID("SH_USER_CONFIG_DIR_NAME_EMPTY", "Sh311");
        public static NwbcTextID SH_USER_CONFIG_DIR_NOT_EXISTS = new NwbcTextID("SH_USER_CONFIG_DIR_NOT_EXISTS", "Sh312");
        public static NwbcTextID SH_USER_CONFIG_DIR_NAME_INVALID = new NwbcTextID("SH_USER_CONFIG_DIR_NAME_INVALID", "Sh313");

		public static NwbcTextID SH_XML_DOCUMENT_FILTER = new NwbcTextID("SH_XML_DOCUMENT_FILTER", "Sh314");
		public static NwbcTextID SH_SHOW_TABS_ON_SEPARATE_ROW = new NwbcTextID("SH_SHOW_TABS_ON_SEPARATE_ROW", "Sh315");
		public static NwbcTextID SH_SHOW_TECHNICAL_NAMES = new NwbcTextID("SH_SHOW_TECHNICAL_NAMES", "Sh316");
        public static NwbcTextID SH_SHELL_TASKBAR_TAB_PREVIEWS = new NwbcTextID("SH_SHELL_TASKBAR_TAB_PREVIEWS", "Sh317");
        public static NwbcTextID SH_SHELL_SHOW_BACK_BUTTON = new NwbcTextID("SH_SHELL_SHOW_BACK_BUTTON", "Sh317a");


        public static NwbcTextID SH_STARTING_BG_TASK = new NwbcTextID("SH_STARTING_BG_TASK", "Sh318");
        public static NwbcTextID SH_BG_TASK_FINISHED = new NwbcTextID("SH_BG_TASK_FINISHED", "Sh319");

        public static NwbcTextID SH_ADMIN_CONFIG_URL_PING_FAILED = new NwbcTextID("SH_ADMIN_CONFIG_URL_PING_FAILED", "Sh320");
        public static NwbcTextID SH_ADMIN_CONFIG_FILE = new NwbcTextID("SH_ADMIN_CONFIG_FILE", "Sh321");
        public static NwbcTextID SH_ADMIN_CONFIG_FILE_INFO = new NwbcTextID("SH_ADMIN_CONFIG_FILE_INFO", "Sh322");
        public static NwbcTextID SH_USER_CONFIG_DIR = new NwbcTextID("SH_USER_CONFIG_DIR", "Sh323");
        public static NwbcTextID SH_USER_CONFIG_DIR_INFO = new NwbcTextID("SH_USER_CONFIG_DIR_INFO", "Sh324");

        public static NwbcTextID SH_UNABLE_TO_LOCATE_FAVORITE = new NwbcTextID("SH_UNABLE_TO_LOCATE_FAVORITE", "Sh325");
        public static NwbcTextID SH_UNABLE_TO_LOCATE_FAVORITE_TEXT = new NwbcTextID("SH_UNABLE_TO_LOCATE_FAVORITE_TEXT", "Sh326");
        public static NwbcTextID SH_CHOOSE_FAVORITE_TEXT = new NwbcTextID("SH_CHOOSE_FAVORITE_TEXT", "Sh327");
        public static NwbcTextID SH_TAB_CONTENTS_NOT_FOUND = new NwbcTextID("SH_TAB_CONTENTS_NOT_FOUND", "Sh328");
        public static NwbcTextID SH_TAB_CONTENTS_NOT_FOUND_TEXT = new NwbcTextID("SH_TAB_CONTENTS_NOT_FOUND_TEXT", "Sh329");
        public static NwbcTextID SH_CHOOSE_TAB_TEXT = new NwbcTextID("SH_CHOOSE_TAB_TEXT", "Sh330");

        public static NwbcTextID SH_FILES = new NwbcTextID("SH_FILES", "Sh331");
        public static NwbcTextID SH_SELECT_ADMIN_CONFIG_FILE_DESCRIPTION = new NwbcTextID("SH_SELECT_ADMIN_CONFIG_FILE_DESCRIPTION", "Sh332");
        public static NwbcTextID SH_SELECT_USER_CONFIG_FILE_DESCRIPTION = new NwbcTextID("SH_SELECT_USER_CONFIG_FILE_DESCRIPTION", "Sh333");
        public static NwbcTextID SH_SELECT_DOWNLOAD_PATH_DESCRIPTION = new NwbcTextID("SH_SELECT_DOWNLOAD_PATH_DESCRIPTION", "Sh333a");
        public static NwbcTextID SH_SELECT_BROWSER_MAPPING_FILE_DESCRIPTION = new NwbcTextID("SH_SELECT_BROWSER_MAPPING_FILE_DESCRIPTION", "Sh333b");

        public static NwbcTextID SH_DROPSHADOW_WINDOW_DECORATION_NAME = new NwbcTextID("SH_DROPSHADOW_WINDOW_DECORATION_NAME", "Sh334");
        public static NwbcTextID SH_GLOW_WINDOW_DECORATION_NAME = new NwbcTextID("SH_GLOW_WINDOW_DECORATION_NAME", "Sh335");

        public static NwbcTextID SH_LOAD_FILE_FAILED = new NwbcTextID("SH_LOAD_FILE_FAILED", "Sh336");
        public static NwbcTextID SH_LOAD_LANDSCAPE_FILE_FAILED = new NwbcTextID("SH_LOAD_LANDSCAPE_FILE_FAILED", "Sh337");
        public static NwbcTextID SH_PARSE_LANDSCAPE_FILE_DOUBLE_UUID = new NwbcTextID("SH_PARSE_LANDSCAPE_FILE_DOUBLE_UUID", "Sh337a");
        public static NwbcTextID SH_PARSE_LANDSCAPE_FILE_FAILED = new NwbcTextID("SH_PARSE_LANDSCAPE_FILE_FAILED", "Sh338");

        public static NwbcTextID SH_BROWSER_INTERNETEXPLORER_NAME = new NwbcTextID("SH_BROWSER_INTERNETEXPLORER_NAME", "Sh338a");
        public static NwbcTextID SH_BROWSER_CHROMIUM_NAME = new NwbcTextID("SH_BROWSER_CHROMIUM_NAME", "Sh338b");
        public static NwbcTextID SH_BROWSER_EDGE_NAME = new NwbcTextID("SH_BROWSER_EDGE_NAME", "Sh338f");
        public static NwbcTextID SH_BROWSER_CHANGED = new NwbcTextID("SH_BROWSER_CHANGED", "Sh338c");
        public static NwbcTextID SH_BROWSER_CHANGED_TITLE = new NwbcTextID("SH_BROWSER_CHANGED_TITLE", "Sh338d");
        public static NwbcTextID SH_SHOW_DEV_TOOLS = new NwbcTextID("SH_SHOW_DEV_TOOLS", "Sh338e");

        public static NwbcTextID SH_LOAD_LANDSCAPE_FILE_FAILED_USE_CACHE = new NwbcTextID("SH_LOAD_LANDSCAPE_FILE_FAILED_USE_CACHE", "Sh338g");
        
        // Crash and Hang handling
		public static NwbcTextID SH_APP_BROWSER_CRASH_TITLE = new NwbcTextID("SH_APP_BROWSER_CRASH_TITLE", "Sh339");
		public static NwbcTextID SH_APP_BROWSER_CRASH_IN_TAB = new NwbcTextID("SH_APP_BROWSER_CRASH_IN_TAB", "Sh340a");
		public static NwbcTextID SH_APP_BROWSER_CRASH_IN_POPUP = new NwbcTextID("SH_APP_BROWSER_CRASH_IN_POPUP", "Sh340b");
        public static NwbcTextID SH_APP_BROWSER_CRASH_IN_SIDEPANEL = new NwbcTextID("SH_APP_BROWSER_CRASH_IN_SIDEPANEL", "Sh340c");
		
        public static NwbcTextID SH_APP_BROWSER_HANG_TITLE = new NwbcTextID("SH_APP_BROWSER_HANG_TITLE", "Sh341");
        public static NwbcTextID SH_APP_BROWSER_HANG_IN_TAB = new NwbcTextID("SH_APP_BROWSER_HANG_IN_TAB", "Sh342a");
        public static NwbcTextID SH_APP_BROWSER_HANG_IN_POPUP = new NwbcTextID("SH_APP_BROWSER_HANG_IN_POPUP", "Sh342b");
        public static NwbcTextID SH_APP_BROWSER_HANG_IN_SIDEPANEL = new NwbcTextID("SH_APP_BROWSER_HANG_IN_SIDEPANEL", "Sh342c");

        public static NwbcTextID SH_APP_BROWSER_CERTIFICATE_ERROR = new NwbcTextID("SH_APP_BROWSER_CERTIFICATE_ERROR", "Sh342d");
       
		public static NwbcTextID SH_IMPORT_FROMFILE_NAME	= new NwbcTextID("SH_IMPORT_FROMFILE_NAME", "Sh349");
        public static NwbcTextID SH_BROWSER_GOOGLECHROME_NAME = new NwbcTextID("SH_BROWSER_GOOGLECHROME_NAME", "Sh350");
		public static NwbcTextID SH_EASY_ACCESS_NAME			= new NwbcTextID("SH_EASY_ACCESS_NAME", "Sh351");

		public static NwbcTextID SH_BROWSER_IMPORT_FROM_FILE = new NwbcTextID("SH_BROWSER_IMPORT_FROM_FILE", "Sh353");


		public static NwbcTextID SH_BROWSER_IMPORT_TITLE = new NwbcTextID("SH_BROWSER_IMPORT_TITLE", "Sh356");
		public static NwbcTextID SH_FAVORITES_IMPORT_ERROR = new NwbcTextID("SH_FAVORITES_IMPORT_ERROR", "Sh357");


		public static NwbcTextID SH_RETURN_FROM_IMPORT = new NwbcTextID("SH_RETURN_FROM_IMPORT", "Sh359");
		public static NwbcTextID SH_OPEN_IMPORT		 = new NwbcTextID("SH_OPEN_IMPORT", "Sh360");
		public static NwbcTextID SH_IMPORT_SUCCESS		 = new NwbcTextID("SH_IMPORT_SUCCESS", "Sh361");

        public static NwbcTextID SH_IMPORT_FROM_BROWSER =  new NwbcTextID("SH_IMPORT_FROM_BROWSER", "Sh363");

		public static NwbcTextID SH_BROWSER_IMPORT_TO	 = new NwbcTextID("SH_BROWSER_IMPORT_TO", "Sh364");
		public static NwbcTextID SH_BROWSER_IMPORT_FROM_FILE_DESCRIPTION	 = new NwbcTextID("SH_BROWSER_IMPORT_FROM_FILE_DESCRIPTION", "Sh365");
		public static NwbcTextID SH_BROWSER_IMPORT_FROM	 = new NwbcTextID("SH_BROWSER_IMPORT_FROM", "Sh366");

		public static NwbcTextID SH_IMPORT_INVALID_PATH = new NwbcTextID("SH_IMPORT_INVALID_PATH", "Sh367");
        
        public static NwbcTextID SH_FALLBACK_BROWSER_TEXT = new NwbcTextID("SH_FALLBACK_BROWSER_TEXT", "Sh400");

        public static NwbcTextID SH_FALLBACK_BROWSER_WRONG_VERSION_TEXT = new NwbcTextID("SH_FALLBACK_BROWSER_WRONG_VERSION_TEXT", "Sh401");

		// Chrome Browser context menu
        public static NwbcTextID TXT_CHROME_CONTEXTMENU_DOWNLOADS = new NwbcTextID("TXT_CHROME_CONTEXTMENU_DOWNLOADS", "ChrCtxMenuDownloads");

        /// <summary>
        /// These entries use translation IDs that begin "Chr" rather than "Sh"; neither the
        /// constructor nor Get depends on the shape.
        /// </summary>
        public static NwbcTextID TXT_CHROME_CONTEXTMENU_DEVTOOLS = new NwbcTextID("TXT_CHROME_CONTEXTMENU_DEVTOOLS", "ChrCtxMenuDevTools");

        public static NwbcTextID TXT_CHROME_CONTEXTMENU_RELOAD = new NwbcTextID("TXT_CHROME_CONTEXTMENU_RELOAD", "ChrCtxMenuReload");

        public static NwbcTextID TXT_CHROME_CONTEXTMENU_OPEN_IN_NEW_TAB = new NwbcTextID("TXT_CHROME_CONTEXTMENU_OPEN_IN_NEW_TAB", "ChrCtxMenuOpenInNewTab");

        public static NwbcTextID TXT_CHROME_CONTEXTMENU_OPEN_IN_NEW_WINDOW = new NwbcTextID("TXT_CHROME_CONTEXTMENU_OPEN_IN_NEW_WINDOW", "ChrCtxMenuOpenInNewWindow");

        public static NwbcTextID TXT_CHROME_CONTEXTMENU_COPY_LINK_LOCATION = new NwbcTextID("TXT_CHROME_CONTEXTMENU_COPY_LINK_LOCATION", "ChrCtxMenuCopyLinkLocation");

        public static NwbcTextID TXT_CHROME_CONTEXTMENU_OPEN_PICTURE_IN_NEW_TAB = new NwbcTextID("TXT_CHROME_CONTEXTMENU_OPEN_PICTURE_IN_NEW_TAB", "ChrCtxMenuOpenPicInNewTab");

        public static NwbcTextID TXT_CHROME_CONTEXTMENU_SAVE_PICTURE_AS = new NwbcTextID("TXT_CHROME_CONTEXTMENU_SAVE_PICTURE_AS", "ChrCtxMenuSavePictureAs");

        public static NwbcTextID TXT_CHROME_CONTEXTMENU_COPY_PICTURE = new NwbcTextID("TXT_CHROME_CONTEXTMENU_COPY_PICTURE", "ChrCtxMenuCopyPicture");

        public static NwbcTextID TXT_CHROME_CONTEXTMENU_COPY_PICTURE_LOCATION = new NwbcTextID("TXT_CHROME_CONTEXTMENU_COPY_PICTURE_LOCATION", "ChrCtxMenuCopyPictureLocation");

		// Chrome Browser download bar
        public static NwbcTextID TXT_CHROME_DOWNLOADBAR_OPEN = new NwbcTextID("TXT_CHROME_DOWNLOADBAR_OPEN", "ChrDlBarOpen");

        public static NwbcTextID TXT_CHROME_DOWNLOADBAR_CANCEL = new NwbcTextID("TXT_CHROME_DOWNLOADBAR_CANCEL", "ChrDlBarCancel");

        public static NwbcTextID TXT_CHROME_DOWNLOADBAR_ABORTED = new NwbcTextID("TXT_CHROME_DOWNLOADBAR_ABORTED", "ChrDlBarAborted");

        public static NwbcTextID TXT_CHROME_DOWNLOADBAR_OPENFOLDER = new NwbcTextID("TXT_CHROME_DOWNLOADBAR_OPENFOLDER", "ChrDlBarOpenFolder");

        public static NwbcTextID TXT_CHROME_DOWNLOADBAR_REMOVE = new NwbcTextID("TXT_CHROME_DOWNLOADBAR_REMOVE", "ChrDlBarRemove");

        public static NwbcTextID TXT_CHROME_DOWNLOADBAR_PROGRESS = new NwbcTextID("TXT_CHROME_DOWNLOADBAR_PROGRESS", "ChrDlBarProgress");

        public static NwbcTextID TXT_CHROME_DOWNLOADBAR_TIME = new NwbcTextID("TXT_CHROME_DOWNLOADBAR_TIME", "ChrDlBarTime");

        public static NwbcTextID TXT_CHROME_DOWNLOADBAR_COMPLETED = new NwbcTextID("TXT_CHROME_DOWNLOADBAR_COMPLETED", "ChrDlBarCompleted");

        /// <summary>
        /// The code ID has a double underscore after TXT. Get finds this entry only under
        /// "TXT__CHROME_DOWNLOAD_FILE_TYPE", not under a single-underscore spelling.
        /// </summary>
        public static NwbcTextID TXT__CHROME_DOWNLOAD_FILE_TYPE = new NwbcTextID("TXT__CHROME_DOWNLOAD_FILE_TYPE", "ChrDlFlTp");

        public static NwbcTextID TXT__CHROME_DOWNLOAD_ALL_FILE_TYPE = new NwbcTextID("TXT__CHROME_DOWNLOAD_ALL_FILE_TYPE", "ChrDlAlFlTp");

		// HTM, new tab page
        public static NwbcTextID HTM_INDEX_WELCOME2 = new NwbcTextID("HTM_INDEX_WELCOME2", "Htm1");
		/// <summary>
		/// The Htm entries run from "Htm1" to "Htm18" in declaration order without gaps; nothing in
		/// the class enforces or uses that sequence.
		/// </summary>
		public static NwbcTextID HTM_INDEX_OVERVIEW = new NwbcTextID("HTM_INDEX_OVERVIEW", "Htm2");
		public static NwbcTextID HTM_INDEX_OVERVIEW_WORKCENTER	 = new NwbcTextID("HTM_INDEX_OVERVIEW_WORKCENTER", "Htm3");
		public static NwbcTextID HTM_INDEX_OVERVIEW_PAGE= new NwbcTextID("HTM_INDEX_OVERVIEW_PAGE", "Htm4");

		public static NwbcTextID HTM_NEWTAB_HEADER1= new NwbcTextID("HTM_NEWTAB_HEADER1", "Htm5");
		public static NwbcTextID HTM_NEWTAB_MFU= new NwbcTextID("HTM_NEWTAB_MFU", "Htm6");
		public static NwbcTextID HTM_NEWTAB_LRU= new NwbcTextID("HTM_NEWTAB_LRU", "Htm7");

		public static NwbcTextID HTM_NEWTAB_INDEX= new NwbcTextID("HTM_NEWTAB_INDEX", "Htm8");
		public static NwbcTextID HTM_NEWTAB_WC= new NwbcTextID("HTM_NEWTAB_WC", "Htm9");

		public static NwbcTextID HTM_NEWTAB_OPEN_INDEX_PAGE= new NwbcTextID("HTM_NEWTAB_OPEN_INDEX_PAGE", "Htm10");
		public static NwbcTextID HTM_NEWTAB_OPEN_INDEX_DESCRIPTION	 = new NwbcTextID("HTM_NEWTAB_OPEN_INDEX_DESCRIPTION", "Htm11");
		public static NwbcTextID HTM_NEWTAB_TITLE	 = new NwbcTextID("HTM_NEWTAB_TITLE", "Htm12");
		public static NwbcTextID HTM_OLD_BROWSER	 = new NwbcTextID("HTM_OLD_BROWSER", "Htm13");

        public static NwbcTextID HTM_LOGO_TEXT      = new NwbcTextID("HTM_LOGO_TEXT", "Htm14");
		public static NwbcTextID HTM_INDEX_WC = new NwbcTextID("HTM_INDEX_WC", "Htm15");

		public static NwbcTextID HTM_NEWTAB_OPEN_EASY_ACCESS= new NwbcTextID("HTM_NEWTAB_OPEN_EASY_ACCESS", "Htm16");
		public static NwbcTextID HTM_NEWTAB_OPEN_EA_DESCRIPTION= new NwbcTextID("HTM_NEWTAB_OPEN_EA_DESCRIPTION", "Htm17");
		public static NwbcTextID HTM_INDEX_ACC_HINT1 = new NwbcTextID("HTM_INDEX_ACC_HINT1", "Htm18");

		// NWBC Property Descriptions
        public static NwbcTextID TXT_NWBC_PROPERTY_RT_GLOBAL_TRACE_LEVEL = new NwbcTextID("TXT_NWBC_PROPERTY_RT_GLOBAL_TRACE_LEVEL", "PrRtGlTlN");
        /// <summary>
        /// Property texts here mostly come in pairs, a TXT_NWBC_PROPERTY_ field and a TXT_NWBC_PD_
        /// field. The class does not link the two members of a pair, so each is looked up by its
        /// own code ID.
        /// </summary>
        public static NwbcTextID TXT_NWBC_PD_RT_GLOBAL_TRACE_LEVEL = new NwbcTextID("TXT_NWBC_PD_RT_GLOBAL_TRACE_LEVEL", "PrRtGlTlD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_GLOBAL_LSHAPE_RTL = new NwbcTextID("TXT_NWBC_PROPERTY_RT_GLOBAL_LSHAPE_RTL", "PrRtGlRtlN");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_ISACTIVE = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_ISACTIVE", "PrRtCoIsAc");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_ISACTIVE = new NwbcTextID("TXT_NWBC_PD_RT_CONN_ISACTIVE", "PrRtCoIsAcD");

        /// <summary>
        /// This TXT_NWBC_PD_ entry sits apart from its TXT_NWBC_PROPERTY_ counterpart above. Since
        /// pairs are not linked, the distance between them has no effect.
        /// </summary>
        public static NwbcTextID TXT_NWBC_PD_RT_GLOBAL_LSHAPE_RTL = new NwbcTextID("TXT_NWBC_PD_RT_GLOBAL_LSHAPE_RTL", "PrRtGlRtlD");
        public static NwbcTextID TXT_NWBC_PROPERTY_RT_GLOBAL_CANVAS_TYPE = new NwbcTextID("TXT_NWBC_PROPERTY_RT_GLOBAL_CANVAS_TYPE", "PrRtGlCvtN");

		public static NwbcTextID TXT_NWBC_PROPERTY_RT_GLOBAL_ACTIVE_CONNECTION = new NwbcTextID("TXT_NWBC_PROPERTY_RT_GLOBAL_ACTIVE_CONNECTION", "PrRtGlAcCo");
        public static NwbcTextID TXT_NWBC_PD_RT_GLOBAL_ACTIVE_CONNECTION = new NwbcTextID("TXT_NWBC_PD_RT_GLOBAL_ACTIVE_CONNECTION", "PrRtGlAcCoD");
        
        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_TYPE = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_TYPE", "PrRtCoTyN");
        public static NwbcTextID TXT_NWBC_PROPERTY_FIORI_CONN_TYPE = new NwbcTextID("TXT_NWBC_PROPERTY_FIORI_CONN_TYPE", "PrRtCoTyFlp");
        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_USE_SECURE_LOGIN_CLIENT = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_USE_SECURE_LOGIN_CLIENT", "PrRtCoRST");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_USER = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_USER", "PrRtCoUsN");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_USER = new NwbcTextID("TXT_NWBC_PD_RT_CONN_USER", "PrRtCoUsD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_PROXY_USER = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_PROXY_USER", "PrRtCoPrUsN");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_PROXY_USER = new NwbcTextID("TXT_NWBC_PD_RT_CONN_PROXY_USER", "PrRtCoPrUsD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_PROXY_PASSWORD = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_PROXY_PASSWORD", "PrRtCoPrPaN");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_PROXY_PASSWORD = new NwbcTextID("TXT_NWBC_PD_RT_CONN_PROXY_PASSWORD", "PrRtCoPrPaD");

        public static NwbcTextID TXT_NWBC_PD_RT_CONN_TYPE = new NwbcTextID("TXT_NWBC_PD_RT_CONN_TYPE", "PrRtCoTyD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_SAPLOGON_DESCR = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_SAPLOGON_DESCR", "PrRtCoSlDesN");
		public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_SAPLOGON_DESCR_EMPTY = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_SAPLOGON_DESCR_EMPTY", "PrRtCoSlDesEmpty");
		public static NwbcTextID TXT_NWBC_LOGON_DESC_INFO_BUTTON_TOOLTIP = new NwbcTextID("TXT_NWBC_LOGON_DESC_INFO_BUTTON_TOOLTIP", "LogDescInfToolTip");
		public static NwbcTextID TXT_NWBC_PROPERTY_FIORI_SAP_GUI_TYPE = new NwbcTextID("TXT_NWBC_PROPERTY_FIORI_SAP_GUI_TYPE", "PrRtCoSaGuTy");
        
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_SAPLOGON_DESCR = new NwbcTextID("TXT_NWBC_PD_RT_CONN_SAPLOGON_DESCR", "PrRtCoSlDesD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_NAME = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_NAME", "PrRtCoNaN");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_NAME = new NwbcTextID("TXT_NWBC_PD_RT_CONN_NAME", "PrRtCoNaD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_URL = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_URL", "PrRtCoUrN");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_URL = new NwbcTextID("TXT_NWBC_PD_RT_CONN_URL", "PrRtCoUrD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_CLIENT = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_CLIENT", "PrRtCoClN");
        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_CLIENT_ACC = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_CLIENT_ACC", "PrRtCoClNAcc");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_CLIENT = new NwbcTextID("TXT_NWBC_PD_RT_CONN_CLIENT", "PrRtCoClD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_LANGUAGE = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_LANGUAGE", "PrRtCoLaN");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_LANGUAGE = new NwbcTextID("TXT_NWBC_PD_RT_CONN_LANGUAGE", "PrRtCoLaD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_COMMENT = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_COMMENT", "PrRtCoCoN");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_COMMENT = new NwbcTextID("TXT_NWBC_PD_RT_CONN_COMMENT", "PrRtCoCoD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_PORTAL_FILTER_ID = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_PORTAL_FILTER_ID", "PrRtCoPoFiN");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_PORTAL_FILTER_ID = new NwbcTextID("TXT_NWBC_PD_RT_CONN_PORTAL_FILTER_ID", "PrRtCoPoFiD");

        public static NwbcTextID TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_VERBOSE = new NwbcTextID("TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_VERBOSE", "PrRtGlTlHV");
        public static NwbcTextID TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_VERBOSE_WITH_HTTP = new NwbcTextID("TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_VERBOSE_WITH_HTTP", "PrRtGlTlHVH");
        
        public static NwbcTextID TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_INFO = new NwbcTextID("TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_INFO", "PrRtGlTlIV");
		public static NwbcTextID TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_WARNING = new NwbcTextID("TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_WARNING", "PrRtGlTlWV");
		public static NwbcTextID TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_ERROR = new NwbcTextID("TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_ERROR", "PrRtGlTlEV");
		public static NwbcTextID TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_OFF = new NwbcTextID("TXT_NWBC_PV_RT_GLOBAL_TRACE_LEVEL_OFF", "PrRtGlTlOV");

        /// <summary>
        /// SMALLEST, SMALLER, MEDIUM, LARGEST, LARGER is only the registration order; nothing in
        /// this class ranks these values.
        /// </summary>
        public static NwbcTextID TXT_NWBC_PV_RT_CANVASE_FONTSIZE_SMALLEST    = new NwbcTextID("TXT_NWBC_PV_RT_CANVASE_FONTSIZE_SMALLEST", "PrCaFoSmt");
        public static NwbcTextID TXT_NWBC_PV_RT_CANVASE_FONTSIZE_SMALLER     = new NwbcTextID("TXT_NWBC_PV_RT_CANVASE_FONTSIZE_SMALLER", "PrCaFoSmr");
        public static NwbcTextID TXT_NWBC_PV_RT_CANVASE_FONTSIZE_MEDIUM      = new NwbcTextID("TXT_NWBC_PV_RT_CANVASE_FONTSIZE_MEDIUM", "PrCaFoMed");
        public static NwbcTextID TXT_NWBC_PV_RT_CANVASE_FONTSIZE_LARGEST     = new NwbcTextID("TXT_NWBC_PV_RT_CANVASE_FONTSIZE_LARGEST", "PrCaFoLat");
        public static NwbcTextID TXT_NWBC_PV_RT_CANVASE_FONTSIZE_LARGER      = new NwbcTextID("TXT_NWBC_PV_RT_CANVASE_FONTSIZE_LARGER", "PrCaFoLar");

		public static NwbcTextID TXT_NWBC_PV_RT_CONN_TYPE_R3 = new NwbcTextID("TXT_NWBC_PV_RT_CONN_TYPE_R3", "PrRtGlTyRV");
        public static NwbcTextID TXT_NWBC_PV_RT_CONN_TYPE_R3_WD = new NwbcTextID("TXT_NWBC_PV_RT_CONN_TYPE_R3_WD", "PrRtGlTyRVWD");

        public static NwbcTextID TXT_NWBC_PV_RT_CONN_TYPE_PORTAL_SUITE = new NwbcTextID("TXT_NWBC_PV_RT_CONN_TYPE_PORTAL_SUITE", "PrRtGlTySV");
		public static NwbcTextID TXT_NWBC_PV_RT_CONN_TYPE_SAPGUI = new NwbcTextID("TXT_NWBC_PV_RT_CONN_TYPE_SAPGUI", "PrRtGlTySG");

        public static NwbcTextID TXT_NWBC_PV_RT_CONN_TYPE_FLP_WD = new NwbcTextID("TXT_NWBC_PV_RT_CONN_TYPE_FLP_WD", "PrRtGlTyFlWd");

        public static NwbcTextID TXT_NWBC_PROPERTY_SG_CONN_TYPE = new NwbcTextID("TXT_NWBC_PROPERTY_SG_CONN_TYPE", "PrSgTyN");
		public static NwbcTextID TXT_NWBC_PROPERTY_SG_USER = new NwbcTextID("TXT_NWBC_PROPERTY_SG_USER", "PrSgUsN");
		public static NwbcTextID TXT_NWBC_PROPERTY_SG_BROWSER = new NwbcTextID("TXT_NWBC_PROPERTY_SG_BROWSER", "PrSgBrs");

		public static NwbcTextID TXT_NWBC_PD_SG_USER = new NwbcTextID("TXT_NWBC_PD_SG_USER", "PrSgUsD");
        public static NwbcTextID TXT_NWBC_PD_SG_CONN_TYPE = new NwbcTextID("TXT_NWBC_PD_SG_CONN_TYPE", "PrSgTyD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SG_SAPLOGON_DESCR = new NwbcTextID("TXT_NWBC_PROPERTY_SG_SAPLOGON_DESCR", "PrSgSlDesN");
        public static NwbcTextID TXT_NWBC_PD_SG_SAPLOGON_DESCR = new NwbcTextID("TXT_NWBC_PD_SG_SAPLOGON_DESCR", "PrSgCoSlDesD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SG_CONN_NAME = new NwbcTextID("TXT_NWBC_PROPERTY_SG_CONN_NAME", "PrSgCoNaN");
        public static NwbcTextID TXT_NWBC_PD_SG_CONN_NAME = new NwbcTextID("TXT_NWBC_PD_SG_CONN_NAME", "PrSgCoNaD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SG_CONN_URL = new NwbcTextID("TXT_NWBC_PROPERTY_SG_CONN_URL", "PrSgCoUrN");
        public static NwbcTextID TXT_NWBC_PD_SG_CONN_URL = new NwbcTextID("TXT_NWBC_PD_SG_CONN_URL", "PrSgCoUrD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SG_CONN_CLIENT = new NwbcTextID("TXT_NWBC_PROPERTY_SG_CONN_CLIENT", "PrSgCoClN");
        public static NwbcTextID TXT_NWBC_PD_SG_CONN_CLIENT = new NwbcTextID("TXT_NWBC_PD_SG_CONN_CLIENT", "PrSgCoClD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SG_LANGUAGE = new NwbcTextID("TXT_NWBC_PROPERTY_SG_LANGUAGE", "PrSgLaN");
        public static NwbcTextID TXT_NWBC_PD_SG_LANGUAGE = new NwbcTextID("TXT_NWBC_PD_SG_LANGUAGE", "PrSgLaD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SG_COMMENT = new NwbcTextID("TXT_NWBC_PROPERTY_SG_COMMENT", "PrSgCoN");
        public static NwbcTextID TXT_NWBC_PD_SG_COMMENT = new NwbcTextID("TXT_NWBC_PD_SG_COMMENT", "PrRSgCoCoD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_DESCRIPTION = new NwbcTextID("TXT_NWBC_PROPERTY_RT_DESCRIPTION", "PrRtDescN");
        public static NwbcTextID TXT_NWBC_PD_RT_DESCRIPTION = new NwbcTextID("TXT_NWBC_PD_RT_DESCRIPTION", "PrRtDescD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_SYSTEM_ID = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_SYSTEM_ID", "PrRtSidN");
		public static NwbcTextID TXT_NWBC_PD_RT_CONN_SYSTEM_ID = new NwbcTextID("TXT_NWBC_PD_RT_CONN_SYSTEM_ID", "PrRtSidD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_MESSAGE_SERVER = new NwbcTextID("TXT_NWBC_PROPERTY_RT_MESSAGE_SERVER", "PrRtMSrvN");
		public static NwbcTextID TXT_NWBC_PD_RT_MESSAGE_SERVER = new NwbcTextID("TXT_NWBC_PD_RT_MESSAGE_SERVER", "PrRtMSrvD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_APP_SERVER = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_APP_SERVER", "PrRtSrvN");
		public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_WEB_DISPATCHER = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_WEB_DISPATCHER", "PrRtWdN");

		public static NwbcTextID TXT_NWBC_PD_RT_CONN_APP_SERVER = new NwbcTextID("TXT_NWBC_PD_RT_CONN_APP_SERVER", "PrRtSrvD");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_SERVER = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_SERVER", "PrRtSrv");

        public static NwbcTextID TXT_NWBC_PROPERTY_RT_CONN_PORTAL_USE_DISPLAY_RULES = new NwbcTextID("TXT_NWBC_PROPERTY_RT_CONN_PORTAL_USE_DISPLAY_RULES", "PrRtUseDRN");
        public static NwbcTextID TXT_NWBC_PD_RT_CONN_PORTAL_USE_DISPLAY_RULES = new NwbcTextID("TXT_NWBC_PD_RT_CONN_PORTAL_USE_DISPLAY_RULES", "PrRtUseDRD");

        public static NwbcTextID TXT_NWBC_PROPERTY_FIORI_URL = new NwbcTextID("TXT_NWBC_PROPERTY_FIORI_URL", "PrFioUrlN");
        public static NwbcTextID TXT_NWBC_PD_FIORI_URL = new NwbcTextID("TXT_NWBC_PD_FIORI_URL", "PrFioUrlD");

        public static NwbcTextID TXT_NWBC_PD_RT_CONN_WEBDISPATCHER_INFO = new NwbcTextID("TXT_NWBC_PD_RT_CONN_WEBDISPATCHER_INFO", "PrRtSrvWDIn");

		public static NwbcTextID TXT_NWBC_DIALOG_INFO_DATA_PRIVACY = new NwbcTextID("TXT_NWBC_DIALOG_INFO_DATA_PRIVACY", "DgInDaPr");
		public static NwbcTextID TXT_NWBC_DIALOG_INFO_APPEARANCE = new NwbcTextID("TXT_NWBC_DIALOG_INFO_APPEARANCE", "DgInDaAp");
		public static NwbcTextID TXT_NWBC_DIALOG_INFO_ACCESSIBILITY = new NwbcTextID("TXT_NWBC_DIALOG_INFO_ACCESSIBILITY", "DgInDaAcc");
        public static NwbcTextID TXT_NWBC_DIALOG_INFO_LOGON = new NwbcTextID("TXT_NWBC_DIALOG_INFO_LOGON", "DgInDaLo");
        public static NwbcTextID TXT_NWBC_DIALOG_INFO_SAPGUI = new NwbcTextID("TXT_NWBC_DIALOG_INFO_SAPGUI", "DgInDaSg");
        public static NwbcTextID TXT_NWBC_DIALOG_INFO_SUPPORT = new NwbcTextID("TXT_NWBC_DIALOG_INFO_SUPPORT", "DgInDaSp");
        public static NwbcTextID TXT_NWBC_DIALOG_INFO_BROWSER = new NwbcTextID("TXT_NWBC_DIALOG_INFO_BROWSER", "DgInDaBr");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_SP_URL = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_SP_URL", "PrShSpUrN");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_GLOBAL_FONT = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_GLOBAL_FONT", "PrShGlFo");
        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_GLOBAL_FONT_ZOOM = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_GLOBAL_FONT_ZOOM", "PrShGlFoSi");
        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_ACCEPTBELIZE = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_ACCEPTBELIZE", "PrShAccBel");
        public static NwbcTextID TXT_NWBC_PD_SHELL_ACCEPTBELIZE = new NwbcTextID("TXT_NWBC_PD_SHELL_ACCEPTBELIZE", "PrShAccBelD");

		public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_MENU_FONT_ZOOM = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_MENU_FONT_ZOOM", "PrShGlFoSiM");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_MENU_CANVAS_FONT_SIZE = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_MENU_CANVAS_FONT_SIZE", "PrShGlCaFoSiM");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_GLOBAL_CANVAS_FONT_SIZE = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_GLOBAL_CANVAS_FONT_SIZE", "PrShGlCaFoSi");
        public static NwbcTextID TXT_NWBC_PROPERTY_USE_SAP_MENU_INSTEAD_USER_MENU = new NwbcTextID("TXT_NWBC_PROPERTY_USE_SAP_MENU_INSTEAD_USER_MENU", "PrUsSaMeInUsMeN");
        public static NwbcTextID TXT_NWBC_PROPERTY_SHOW_TECHNICAL_NAMES = new NwbcTextID("TXT_NWBC_PROPERTY_SHOW_TECHNICAL_NAMES", "PrShTeNaN");
        public static NwbcTextID TXT_NWBC_PROPERTY_MIX_REMOTE_FAVORITES_INTO_MENUTREE = new NwbcTextID("TXT_NWBC_PROPERTY_MIX_REMOTE_FAVORITES_INTO_MENUTREE", "PrUsSaFaAsMeN");
        public static NwbcTextID TXT_NWBC_PROPERTY_MIX_REMOTE_FAVORITES_INTO_NAVTREE = new NwbcTextID("TXT_NWBC_PROPERTY_MIX_REMOTE_FAVORITES_INTO_NAVTREE", "PrUsSaFaAsSeMaN");

        public static NwbcTextID TXT_NWBC_PD_USE_SAP_FAVORITES_AS_MENU = new NwbcTextID("TXT_NWBC_PD_USE_SAP_FAVORITES_AS_MENU", "PrUsSaFaAsMeD");
        public static NwbcTextID TXT_NWBC_PD_USE_SAP_MENU_INSTEAD_USER_MENU = new NwbcTextID("TXT_NWBC_PD_USE_SAP_MENU_INSTEAD_USER_MENU", "PrUsSaMeInUsMeD");
        public static NwbcTextID TXT_NWBC_PD_SHOW_TECHNICAL_NAMES = new NwbcTextID("TXT_NWBC_PD_SHOW_TECHNICAL_NAMES", "PrShTeNaD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_NAVIGATION_TABS = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_NAVIGATION_TABS","PrShNaTaN");

        public static NwbcTextID TXT_NWBC_PD_SHELL_NAVIGATION_TABS = new NwbcTextID("TXT_NWBC_PD_SHELL_NAVIGATION_TABS", "PrShNaTaD");

        public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_APPEARANCE = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_APPEARANCE", "PrRtGlHtNaBcD");
		public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_ACCESSIBILITY = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_ACCESSIBILITY", "PrRtGlHtNaBcE");
		public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_SAPEASYACCESSMENU = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_SAPEASYACCESSMENU", "PrRtGlHtNaBcF");
		public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_OTHER = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_OTHER", "PrRtGlHtNaBcG");
		public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_LOGON = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_LOGON", "PrRtGlHtNaBcH");
		
        public static NwbcTextID TXT_NWBC_CATEGORY_SYSINFO_SESSION = new NwbcTextID("TXT_NWBC_CATEGORY_SYSINFO_SESSION", "PrRtGClSS");
        public static NwbcTextID TXT_NWBC_CATEGORY_SYSINFO_PROCESS = new NwbcTextID("TXT_NWBC_CATEGORY_SYSINFO_PROCESS", "PrRtGClSP");
        public static NwbcTextID TXT_NWBC_CATEGORY_SYSINFO_SOFTWARE = new NwbcTextID("TXT_NWBC_CATEGORY_SYSINFO_SOFTWARE", "PrRtGClSSW");
        public static NwbcTextID TXT_NWBC_CATEGORY_SYSINFO_HARDWARE = new NwbcTextID("TXT_NWBC_CATEGORY_SYSINFO_HARDWARE", "PrRtGClSHWR");
        public static NwbcTextID TXT_NWBC_CATEGORY_SYSINFO_GRAPHICS = new NwbcTextID("TXT_NWBC_CATEGORY_SYSINFO_GRAPHICS", "PrRtGClSGRF");

        public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_BROWSER = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_BROWSER", "PrRtGlHtBrw");
        public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_BROWSER_CTRL = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_BROWSER_CTRL", "PrRtGlHtBrwCtrl");

        public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_VISUALDESIGN = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_VISUALDESIGN", "PrRtGlVsDsgn");
        public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_INTERACTIONDESIGN = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_INTERACTIONDESIGN", "PrRtGlItrDsgn");
        public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_KEYBOARD_SHRTC = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_KEYBOARD_SHRTC", "PrRtGlKbdShtc");
        public static NwbcTextID TXT_NWBC_CATEGORY_PERSGLOBAL_ACCESSIBILITY_MODE = new NwbcTextID("TXT_NWBC_CATEGORY_PERSGLOBAL_ACCESSIBILITY_MODE", "PrSCGlAccMd");
		/// <summary>
		/// An SH_-prefixed entry placed among TXT_NWBC_ entries. Prefixes are only naming
		/// conventions, and every entry lives in the same AllInstances dictionary.
		/// </summary>
		public static NwbcTextID SH_DATA_PRIVACY_DIALOG_TITLE = new NwbcTextID("SH_DATA_PRIVACY_DIALOG_TITLE", "ShDpDgTl");
		public static NwbcTextID TXT_NWBC_CATEGORY_DATAPRIVACY_RECENTS = new NwbcTextID("TXT_NWBC_CATEGORY_DATAPRIVACY_RECENTS", "DaPrDiCtRc");
		public static NwbcTextID TXT_NWBC_CATEGORY_DATAPRIVACY_TABS = new NwbcTextID("TXT_NWBC_CATEGORY_DATAPRIVACY_TABS", "DaPrDiCtTb");
		public static NwbcTextID TXT_NWBC_CATEGORY_DATAPRIVACY_FAVORITES = new NwbcTextID("TXT_NWBC_CATEGORY_DATAPRIVACY_FAVORITES", "DaPrDiCtFv");
		public static NwbcTextID TXT_NWBC_CATEGORY_DATAPRIVACY_CACHE_FOLDER = new NwbcTextID("TXT_NWBC_CATEGORY_DATAPRIVACY_CACHE_FOLDER", "DaPrDiCtLc");
		public static NwbcTextID TXT_NWBC_CATEGORY_DATAPRIVACY_TRACES = new NwbcTextID("TXT_NWBC_CATEGORY_DATAPRIVACY_TRACES", "DaPrDiCtTr");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_CLEAR_RECENTS = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_CLEAR_RECENTS", "DaPrDiClRcBt");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_REMOVE_PINNED_TABS = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_REMOVE_PINNED_TABS", "DaPrDiRmPiTbBt");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_REMOVE_FAVORITES = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_REMOVE_FAVORITES", "DaPrDiRmFvBt");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_CLEAR_CACHE = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_CLEAR_CACHE", "DaPrDiClChBt");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_CLEAR_TRACES = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_CLEAR_TRACES", "DaPrDiClTrBt");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_OPEN_TRACE_FOLDER = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_OPEN_TRACE_FOLDER", "DaPrDiOpTrFd");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_OPEN_CACHE_FOLDER = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_OPEN_CACHE_FOLDER", "DaPrDiOpChFd");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_OPEN_IE_DELETE_HISTORY = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_OPEN_IE_DELETE_HISTORY", "DaPrDiDlIeCh");
        public static NwbcTextID TXT_NWBC_DATA_PRIVACY_CLEAR_CHR_CACHE = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_CLEAR_CHR_CACHE", "DaPrDiDlChCh");
        public static NwbcTextID TXT_NWBC_DATA_PRIVACY_CLEAR_EDGE_CACHE = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_CLEAR_EDGE_CACHE", "DaPrDiDlEdCh");

        
        public static NwbcTextID TXT_NWBC_DATA_PRIVACY_REMOVE_USER_NAMES = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_REMOVE_USER_NAMES", "DaPrDiRmUrNa");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_USER_NAMES_REMOVED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_USER_NAMES_REMOVED", "DaPrDiRmUrNaSc");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_USER_NAMES_NOT_REMOVED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_USER_NAMES_NOT_REMOVED", "DaPrDiRmUrNaEr");

		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_CACHE_NOT_EXISTS = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_CACHE_NOT_EXISTS", "DaPrChDtEx");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_CACHE_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_CACHE_DELETED", "DaPrChDtSc");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_CACHE_NOT_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_CACHE_NOT_DELETED", "DaPrChDtEr");

		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_FAV_NOT_EXISTS = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_FAV_NOT_EXISTS", "DaPrFvDtEx");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_FAV_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_FAV_DELETED", "DaPrFvDtSc");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_FAV_NOT_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_FAV_NOT_DELETED", "DaPrFvDtEr");

		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_RIC_NOT_EXISTS = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_RIC_NOT_EXISTS", "DaPrRcDtEx");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_RIC_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_RIC_DELETED", "DaPrRcDtSc");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_RIC_NOT_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_RIC_NOT_DELETED", "DaPrRcDtEr");

		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_PT_NOT_EXISTS = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_PT_NOT_EXISTS", "DaPrPtDtEx");
        public static NwbcTextID TXT_NWBC_DATA_PRIVACY_PT_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_PT_DELETED", "DaPrPtDtSc");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_PT_NOT_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_PT_NOT_DELETED", "DaPrPtDtEr");

		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_TR_NOT_EXISTS = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_TR_NOT_EXISTS", "DaPrTrDtEx");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_TR_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_TR_DELETED", "DaPrTrDtSc");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_TR_NOT_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_TR_NOT_DELETED", "DaPrTrDtEr");

		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_TR_FOLDER_IN_USE = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_TR_FOLDER_IN_USE", "DaPrTrDtErr");
		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_CH_FOLDER_IN_USE = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_CH_FOLDER_IN_USE", "DaPrChDtErrInUse");

		public static NwbcTextID TXT_NWBC_DATA_PRIVACY_CR_CACHE_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_CR_CACHE_DELETED", "DaPrCrChDtSc");
        
        public static NwbcTextID TXT_NWBC_DATA_PRIVACY_EDGE_FOLDER_IN_USE = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_EDGE_FOLDER_IN_USE", "DaPrEdDtErrInUse");
        public static NwbcTextID TXT_NWBC_DATA_PRIVACY_EDGE_CACHE_DELETED = new NwbcTextID("TXT_NWBC_DATA_PRIVACY_EDGE_CACHE_DELETED", "DaPrEdChDtSc");

		public static NwbcTextID TXT_NWBC_PROPERTY_CACHE_LOCATION = new NwbcTextID("TXT_NWBC_PROPERTY_CACHE_LOCATION", "PrShChLc");
		public static NwbcTextID TXT_NWBC_PD_CACHE_LOCATION = new NwbcTextID("TXT_NWBC_PD_CACHE_LOCATION", "PdShChLc");
		public static NwbcTextID TXT_NWBC_PROPERTY_CACHE_NA_TITLE = new NwbcTextID("TXT_NWBC_PROPERTY_CACHE_NA_TITLE", "PrShChFdNoAc");
		/// <summary>
		/// This code ID ends in "_Message" with mixed case, unlike the all-upper-case keys around
		/// it, so Get must be called with exactly that casing.
		/// </summary>
		public static NwbcTextID TXT_NWBC_PROPERTY_CACHE_NA_Message = new NwbcTextID("TXT_NWBC_PROPERTY_CACHE_NA_Message", "PrShChFdNoAcMsg");
		public static NwbcTextID TXT_NWBC_PROPERTY_TRACE_NOTIFICATION = new NwbcTextID("TXT_NWBC_PROPERTY_TRACE_NOTIFICATION", "PrShTrNf");
        public static NwbcTextID TXT_NWBC_PD_TRACE_NOTIFICATION = new NwbcTextID("TXT_NWBC_PD_TRACE_NOTIFICATION", "PdShTrNf");

        public static NwbcTextID TXT_NWBC_PROPERTY_DO_NOT_SAVE_CONNECTION_USER = new NwbcTextID("TXT_NWBC_PROPERTY_DO_NOT_SAVE_CONNECTION_USER", "PrShSvCnUr");
		public static NwbcTextID TXT_NWBC_PD_DO_NOT_SAVE_CONNECTION_USER = new NwbcTextID("TXT_NWBC_PD_DO_NOT_SAVE_CONNECTION_USER", "PdShSvCnUr");

        // NWBC System Info
        public static NwbcTextID TXT_NWBC_SYSINFO_CMDLINE = new NwbcTextID("TXT_NWBC_SYSINFO_CMDLINE", "PrRtGClSCMD");
        /// <summary>
        /// ToString on this instance yields "TXT_NWBC_SYSINFO_LOCALE -&gt; PrRtGClSLCL"; nothing
        /// else in the class reads either string.
        /// </summary>
        public static NwbcTextID TXT_NWBC_SYSINFO_LOCALE = new NwbcTextID("TXT_NWBC_SYSINFO_LOCALE", "PrRtGClSLCL");
        public static NwbcTextID TXT_NWBC_SYSINFO_CLIENTVERSION = new NwbcTextID("TXT_NWBC_SYSINFO_CLIENTVERSION", "PrRtGClSCVR");
        public static NwbcTextID TXT_NWBC_SYSINFO_SERVERVERSION = new NwbcTextID("TXT_NWBC_SYSINFO_SERVERVERSION", "PrRtGClSSVR");
        public static NwbcTextID TXT_NWBC_SYSINFO_GUIVERSION = new NwbcTextID("TXT_NWBC_SYSINFO_GUIVERSION", "PrRtGClSGVR");

        public static NwbcTextID TXT_NWBC_SYSINFO_IEVERSION = new NwbcTextID("TXT_NWBC_SYSINFO_IEVERSION", "PrRtGClSIEVR");
        public static NwbcTextID TXT_NWBC_SYSINFO_DOTNETVERSION = new NwbcTextID("TXT_NWBC_SYSINFO_DOTNETVERSION", "PrRtGClSNETVR");
		public static NwbcTextID TXT_NWBC_SYSINFO_JAVAVERSION = new NwbcTextID("TXT_NWBC_SYSINFO_JAVAVERSION", "PrRtGClSJVVR");
		public static NwbcTextID TXT_NWBC_SYSINFO_OSVERSION = new NwbcTextID("TXT_NWBC_SYSINFO_OSVERSION", "PrRtGClSOSVR");
		public static NwbcTextID TXT_NWBC_SYSINFO_PCTYPE = new NwbcTextID("TXT_NWBC_SYSINFO_PCTYPE", "PrRtGClSPCT");
		public static NwbcTextID TXT_NWBC_SYSINFO_CPU = new NwbcTextID("TXT_NWBC_SYSINFO_CPU", "PrRtGClSCPU");
		public static NwbcTextID TXT_NWBC_SYSINFO_MEM = new NwbcTextID("TXT_NWBC_SYSINFO_MEM", "PrRtGClSMEM");
		public static NwbcTextID TXT_NWBC_SYSINFO_GRFC = new NwbcTextID("TXT_NWBC_SYSINFO_GRFC", "PrRtGClSGRFC");
		public static NwbcTextID TXT_NWBC_SYSINFO_DSPL = new NwbcTextID("TXT_NWBC_SYSINFO_DSPL", "PrRtGClSDSPL");
        
        public static NwbcTextID TXT_NWBC_SYSINFO_DXVERSION = new NwbcTextID("TXT_NWBC_SYSINFO_DXVERSION", "PrRtGClSDXVER");

        public static NwbcTextID TXT_NWBC_SYSINFO_NOTCONNECTED = new NwbcTextID("TXT_NWBC_SYSINFO_NOTCONNECTED", "PrRtGClSNTCTD");

        public static NwbcTextID TXT_NWBC_SYSINFO_PERMISSIONSLBL = new NwbcTextID("TXT_NWBC_SYSINFO_PERMISSIONSLBL", "PrRtGClSPERMLBL");
		public static NwbcTextID TXT_NWBC_SYSINFO_PERMISSIONS = new NwbcTextID("TXT_NWBC_SYSINFO_PERMISSIONS", "PrRtGClSPERM");
        
        public static NwbcTextID TXT_NWBC_PD_SHELL_SP_URL = new NwbcTextID("TXT_NWBC_PD_SHELL_SP_URL", "PrShSpUrD");

        public static NwbcTextID TXT_NWBC_PD_SHELL_GLOBAL_FONT_ZOOM = new NwbcTextID("TXT_NWBC_PD_SHELL_GLOBAL_FONT_ZOOM", "PrShGlFoSiD");

        public static NwbcTextID TXT_NWBC_PD_SHELL_GLOBAL_CANVAS_FONT_SIZE = new NwbcTextID("TXT_NWBC_PD_SHELL_GLOBAL_CANVAS_FONT_SIZE", "PrShGlCaFoSiD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_GLOBAL_THEME = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_GLOBAL_THEME", "PrShGlThN");
        public static NwbcTextID TXT_NWBC_PD_SHELL_GLOBAL_THEME = new NwbcTextID("TXT_NWBC_PD_SHELL_GLOBAL_THEME", "PrShGlThD");

		public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_WINDOWMANAGER = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_WINDOWMANAGER", "PrShWiN");
        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_TASKBAR_TAB_PREVIEWS = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_TASKBAR_TAB_PREVIEWS", "PrShTaTaPr");
        public static NwbcTextID TXT_NWBC_PROPERTY_ENABLE_SAPGUIOKCODE = new NwbcTextID("TXT_NWBC_PROPERTY_ENABLE_SAPGUIOKCODE", "PrShEnSaCo");
		public static NwbcTextID TXT_NWBC_PROPERTY_KEEP_SAPGUITHEME = new NwbcTextID("TXT_NWBC_PROPERTY_KEEP_SAPGUITHEME", "PrShKeSaTh");

		public static NwbcTextID TXT_NWBC_PD_SHELL_WINDOWMANAGER = new NwbcTextID("TXT_NWBC_PD_SHELL_WINDOWMANAGER", "PrShWiD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_SP_ADVANCED_URL = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_SP_ADVANCED_URL", "PrShSpAuN");

        public static NwbcTextID TXT_NWBC_PD_SHELL_SP_ADVANCED_URL = new NwbcTextID("TXT_NWBC_PD_SHELL_SP_ADVANCED_URL", "PrShSpAuD");

        public static NwbcTextID TXT_NWBC_PD_PROPERTY_ENABLE_SAPGUIOKCODE = new NwbcTextID("TXT_NWBC_PD_PROPERTY_ENABLE_SAPGUIOKCODE", "PrShSpEnSaCo");
        public static NwbcTextID TXT_NWBC_PD_PROPERTY_KEEP_SAPGUITHEME = new NwbcTextID("TXT_NWBC_PD_PROPERTY_KEEP_SAPGUITHEME", "PrShSpKeSaTh");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_SP_NAME = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_SP_NAME", "PrShSpNaN");

        public static NwbcTextID TXT_NWBC_PD_SHELL_SP_NAME = new NwbcTextID("TXT_NWBC_PD_SHELL_SP_NAME", "PrShSpNaD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_SP_MNEMONIC = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_SP_MNEMONIC", "PrShSpMnN");

        public static NwbcTextID TXT_NWBC_PD_SHELL_SP_MNEMONIC = new NwbcTextID("TXT_NWBC_PD_SHELL_SP_MNEMONIC", "PrShSpMnD");

        public static NwbcTextID TXT_NWBC_TASKBAR_JUMPLIST_TASK = new NwbcTextID("TXT_NWBC_TASKBAR_JUMPLIST_TASK", "TbJlTask");
        public static NwbcTextID TXT_NWBC_TASKBAR_JUMPLIST_FREQUENT = new NwbcTextID("TXT_NWBC_TASKBAR_JUMPLIST_FREQUENT", "TbJlFreq");
        public static NwbcTextID TXT_NWBC_TASKBAR_JUMPLIST_NEWWINDOW = new NwbcTextID("TXT_NWBC_TASKBAR_JUMPLIST_NEWWINDOW", "TbJlNW");
        public static NwbcTextID TXT_NWBC_TASKBAR_JUMPLIST_NEWTAB = new NwbcTextID("TXT_NWBC_TASKBAR_JUMPLIST_NEWTAB", "TbJlNT");

        public static NwbcTextID TXT_NWBC_PROPERTY_WINGUI_CHECK = new NwbcTextID("TXT_NWBC_PROPERTY_WINGUI_CHECK", "PrWgCheck");
        public static NwbcTextID TXT_NWBC_PD_WINGUI_CHECK = new NwbcTextID("TXT_NWBC_PD_WINGUI_CHECK", "PrWgCheckL");
        public static NwbcTextID TXT_NWBC_PROPERTY_START_TR_WITHOUT_CHECK = new NwbcTextID("TXT_NWBC_PROPERTY_START_TR_WITHOUT_CHECK", "PrStTrWuCheck");
		public static NwbcTextID TXT_NWBC_PD_START_TR_WITHOUT_CHECK = new NwbcTextID("TXT_NWBC_PD_START_TR_WITHOUT_CHECK", "PrStTrWuCheckD");

		public static NwbcTextID TXT_NWBC_PROPERTY_MERGE_GUI_TOOLBAR = new NwbcTextID("TXT_NWBC_PROPERTY_MERGE_GUI_TOOLBAR", "PrMrgTb");
		public static NwbcTextID TXT_NWBC_PD_MERGE_GUI_TOOLBAR = new NwbcTextID("TXT_NWBC_PD_MERGE_GUI_TOOLBAR", "PrMrgTbD");

		public static NwbcTextID TXT_NWBC_PROPERTY_OPEN_GUI_SESSION_IN_NEW_WINDOW = new NwbcTextID("TXT_NWBC_PROPERTY_OPEN_GUI_SESSION_IN_NEW_WINDOW", "PrOpenNewWnd");
		public static NwbcTextID TXT_NWBC_PD_OPEN_GUI_SESSION_IN_NEW_WINDOW = new NwbcTextID("TXT_NWBC_PD_OPEN_GUI_SESSION_IN_NEW_WINDOW", "PrOpenNewWndD");

		public static NwbcTextID TXT_NWBC_PROPERTY_DO_NOT_CLOSE_GUI_TABS = new NwbcTextID("TXT_NWBC_PROPERTY_DO_NOT_CLOSE_GUI_TABS", "PrNotCloseTabs");
		public static NwbcTextID TXT_NWBC_PD_DO_NOT_CLOSE_GUI_TABS = new NwbcTextID("TXT_NWBC_PD_DO_NOT_CLOSE_GUI_TABS", "PrNotCloseTabsD");

		public static NwbcTextID TXT_NWBC_PROPERTY_SHOW_GUI_CAPTION = new NwbcTextID("TXT_NWBC_PROPERTY_SHOW_GUI_CAPTION", "PrShowTitleBar");
		public static NwbcTextID TXT_NWBC_PD_SHOW_GUI_CAPTION = new NwbcTextID("TXT_NWBC_PD_SHOW_GUI_CAPTION", "PrShowTitleBarD");

		public static NwbcTextID TXT_NWBC_PROPERTY_SIDEPANEL_NAME = new NwbcTextID("TXT_NWBC_PROPERTY_SIDEPANEL_NAME", "PrSiPlTl");
        public static NwbcTextID TXT_NWBC_PD_SIDEPANEL_NAME = new NwbcTextID("TXT_NWBC_PD_SIDEPANEL_NAME", "PrSiPlTlD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SIDEPANEL_URL = new NwbcTextID("TXT_NWBC_PROPERTY_SIDEPANEL_URL", "PrSiPlUr");

		public static NwbcTextID TXT_NWBC_PROPERTY_GUID = new NwbcTextID("TXT_NWBC_PROPERTY_GUID", "PrGu");
		public static NwbcTextID TXT_NWBC_PD_GUID = new NwbcTextID("TXT_NWBC_PD_GUID", "PrGuD");

		public static NwbcTextID TXT_NWBC_PROPERTY_OPEN_SIDEPANEL_WITH_NEW_TAB = new NwbcTextID("TXT_NWBC_PROPERTY_OPEN_SIDEPANEL_WITH_NEW_TAB", "PrSiPlNewInTab");
		public static NwbcTextID TXT_NWBC_PD_OPEN_SIDEPANEL_WITH_NEW_TAB = new NwbcTextID("TXT_NWBC_PD_OPEN_SIDEPANEL_WITH_NEW_TAB", "PrSiPlNewInTabD");

		public static NwbcTextID TXT_NWBC_PROPERTY_PLUGIN_NAME = new NwbcTextID("TXT_NWBC_PROPERTY_PLUGIN_NAME", "PrPlNa");
		public static NwbcTextID TXT_NWBC_PROPERTY_PLUGIN = new NwbcTextID("TXT_NWBC_PROPERTY_PLUGIN", "PrPl");

		public static NwbcTextID TXT_NWBC_PROPERTY_SC_GLOBAL_ANIM_FOCUS = new NwbcTextID("TXT_NWBC_PROPERTY_SC_GLOBAL_ANIM_FOCUS", "PrScGlAfN");
		public static NwbcTextID TXT_NWBC_PD_SC_GLOBAL_ANIM_FOCUS = new NwbcTextID("TXT_NWBC_PD_SC_GLOBAL_ANIM_FOCUS", "PrScGlAfD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHOW_SYSTEM_INFO = new NwbcTextID("TXT_NWBC_PROPERTY_SHOW_SYSTEM_INFO", "PrShSyIn");
		public static NwbcTextID TXT_NWBC_PD_SHOW_SYSTEM_INFO = new NwbcTextID("TXT_NWBC_PD_SHOW_SYSTEM_INFO", "PrShSyInD");

		public static NwbcTextID TXT_NWBC_PROPERTY_SHOW_SYSTEM_INFO_ON_TABS = new NwbcTextID("TXT_NWBC_PROPERTY_SHOW_SYSTEM_INFO_ON_TABS", "PrShSyInTb");
		public static NwbcTextID TXT_NWBC_PD_SHOW_SYSTEM_INFO_ON_TABS = new NwbcTextID("TXT_NWBC_PD_SHOW_SYSTEM_INFO_ON_TABS", "PrShSyInTbD");

		public static NwbcTextID TXT_NWBC_PROPERTY_SHOW_TABS_ON_SEPARATE_ROW = new NwbcTextID("TXT_NWBC_PROPERTY_SHOW_TABS_ON_SEPARATE_ROW", "PrShTaSeRo");
        public static NwbcTextID TXT_NWBC_PD_SHOW_TABS_ON_SEPARATE_ROW = new NwbcTextID("TXT_NWBC_PD_SHOW_TABS_ON_SEPARATE_ROW", "PrShTaSeRoD");

        public static NwbcTextID TXT_NWBC_PROPERTY_BACKBUTTON_AVAILABLE = new NwbcTextID("TXT_NWBC_PROPERTY_BACKBUTTON_AVAILABLE", "PrShBaBu");
		public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_ENABLE_TAB_ANIMATION = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_ENABLE_TAB_ANIMATION", "PrShEnTaAn");
		/// <summary>
		/// This code ID has a double underscore after PD. "TXT_NWBC_PD_SHELL_ENABLE_TAB_ANIMATION"
		/// with a single underscore is not registered, so Get returns null for it.
		/// </summary>
		public static NwbcTextID TXT_NWBC_PD__SHELL_ENABLE_TAB_ANIMATION = new NwbcTextID("TXT_NWBC_PD__SHELL_ENABLE_TAB_ANIMATION", "PrShEnTaAnD");
        public static NwbcTextID TXT_NWBC_PROPERTY_USE_DEFAULT_CONNECTION = new NwbcTextID("TXT_NWBC_PROPERTY_USE_DEFAULT_CONNECTION", "PrPrSlCo");

        public static NwbcTextID TXT_NWBC_PROPERTY_SELECT_DEFCON_INFO_TITLE = new NwbcTextID("TXT_NWBC_PROPERTY_SELECT_DEFCON_INFO_TITLE", "PrPrSlCoTi");
        public static NwbcTextID TXT_NWBC_PROPERTY_SELECT_DEFCON_INFO_MESSAGE = new NwbcTextID("TXT_NWBC_PROPERTY_SELECT_DEFCON_INFO_MESSAGE", "PrPrSlCoIn");
        public static NwbcTextID TXT_NWBC_PROPERTY_SELECTED_DEFAULT_CONNECTION_LABEL = new NwbcTextID("TXT_NWBC_PROPERTY_SELECTED_DEFAULT_CONNECTION_LABEL", "PrPrSlDfCoLb");
        public static NwbcTextID TXT_NWBC_PROPERTY_NO_SELECTED_DEFAULT_CONNECTION = new NwbcTextID("TXT_NWBC_PROPERTY_NO_SELECTED_DEFAULT_CONNECTION", "PrPrNoSlDfCo");

        public static NwbcTextID TXT_NWBC_PROPERTY_SC_GLOBAL_ACCESSIBILITY_MODE = new NwbcTextID("TXT_NWBC_PROPERTY_SC_GLOBAL_ACCESSIBILITY_MODE", "PrSCGlAcc");
        public static NwbcTextID TXT_NWBC_PD_SC_GLOBAL_ACCESSIBILITY_MODE = new NwbcTextID("TXT_NWBC_PD_SC_GLOBAL_ACCESSIBILITY_MODE", "PrSCGlAccD");

        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_AUTOLOGON_MODE = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_AUTOLOGON_MODE", "PrShAuMo");
        public static NwbcTextID TXT_NWBC_PD_SHELL_AUTOLOGON_MODE = new NwbcTextID("TXT_NWBC_PD_SHELL_AUTOLOGON_MODE", "PrPdShAuMo");

        public static NwbcTextID TXT_NWBC_PROPERTY_WARN_BEFORE_SCRIPT_RUN = new NwbcTextID("TXT_NWBC_PROPERTY_WARN_BEFORE_SCRIPT_RUN", "PrWaBeScRu");
        public static NwbcTextID TXT_NWBC_PD_WARN_BEFORE_SCRIPT_RUN = new NwbcTextID("TXT_NWBC_PD_WARN_BEFORE_SCRIPT_RUN", "PrWaBeScRuD");

        public static NwbcTextID TXT_NWBC_PROPERTY_ANNOUNCE_DYNAMIC_SEARCHPROVIDERS_VIA_TRAYBALLOONS = new NwbcTextID("TXT_NWBC_PROPERTY_ANNOUNCE_DYNAMIC_SEARCHPROVIDERS_VIA_TRAYBALLOONS", "PrShAnSP");
        public static NwbcTextID TXT_NWBC_PD_ANNOUNCE_DYNAMIC_SEARCHPROVIDERS_VIA_TRAYBALLOONS = new NwbcTextID("TXT_NWBC_PD_ANNOUNCE_DYNAMIC_SEARCHPROVIDERS_VIA_TRAYBALLOONS", "PrPdShAnSP");

        public static NwbcTextID TXT_NWBC_PROPERTY_ENABLE_WC_QUICKLINKS_ON_INDEX_PAGE = new NwbcTextID("TXT_NWBC_PROPERTY_ENABLE_WC_QUICKLINKS_ON_INDEX_PAGE", "PrEnWcQl");
		public static NwbcTextID TXT_NWBC_PD_ENABLE_WC_QUICKLINKS_ON_INDEX_PAGE = new NwbcTextID("TXT_NWBC_PD_ENABLE_WC_QUICKLINKS_ON_INDEX_PAGE", "PrEnWcQlD");
        
        public static NwbcTextID TXT_NWBC_PROPERTY_CHROMIUM_ASK_FOR_FILELOCATION_BEFORE_DOWNLOAD = new NwbcTextID("TXT_NWBC_PROPERTY_CHROMIUM_ASK_FOR_FILELOCATION_BEFORE_DOWNLOAD", "PrShAsDoLo");
        public static NwbcTextID TXT_NWBC_PD_CHROMIUM_ASK_FOR_FILELOCATION_BEFORE_DOWNLOAD = new NwbcTextID("TXT_NWBC_PD_CHROMIUM_ASK_FOR_FILELOCATION_BEFORE_DOWNLOAD", "PrPdShAsDoLo");
        public static NwbcTextID TXT_NWBC_PROPERTY_CHROMIUM_DOWNLOADPATH = new NwbcTextID("TXT_NWBC_PROPERTY_CHROMIUM_DOWNLOADPATH", "PrShDoLoPt");
        public static NwbcTextID TXT_NWBC_PD_CHROMIUM_DOWNLOADPATH = new NwbcTextID("TXT_NWBC_PD_CHROMIUM_DOWNLOADPATH", "PrShDoLoPtD");
       
        public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_LOGON_ENTRY_PAGE = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_LOGON_ENTRY_PAGE", "PrShLoEnPa");
        public static NwbcTextID TXT_NWBC_PD_SHELL_LOGON_ENTRY_PAGE = new NwbcTextID("TXT_NWBC_PD_SHELL_LOGON_ENTRY_PAGE", "PrShLoEnPaD");

        public static NwbcTextID TXT_NWBC_PV_SHELL_LOGON_ENTRY_PAGE_FIRST_WORKCENTER = new NwbcTextID("TXT_NWBC_PV_SHELL_LOGON_ENTRY_PAGE_FIRST_WORKCENTER", "PrShLoEnPaFw");
		public static NwbcTextID TXT_NWBC_PV_SHELL_LOGON_ENTRY_PAGE_INDEX_PAGE = new NwbcTextID("TXT_NWBC_PV_SHELL_LOGON_ENTRY_PAGE_INDEX_PAGE", "PrShLoEnPaIp");
        public static NwbcTextID TXT_NWBC_PV_SHELL_LOGON_ENTRY_PAGE_NEWTAB_PAGE = new NwbcTextID("TXT_NWBC_PV_SHELL_LOGON_ENTRY_PAGE_NEWTAB_PAGE", "PrShLoEnPaNp");
		public static NwbcTextID TXT_NWBC_PV_SHELL_LOGON_ENTRY_PAGE_FIRST_PINNED_TAB = new NwbcTextID("TXT_NWBC_PV_SHELL_LOGON_ENTRY_PAGE_FIRST_PINNED_TAB", "PrShLoEnPaFp");

		public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_CLIENT_LANGUAGE = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_CLIENT_LANGUAGE", "PrShLoClLa");
		public static NwbcTextID TXT_NWBC_PD_SHELL_CLIENT_LANGUAGE = new NwbcTextID("TXT_NWBC_PD_SHELL_CLIENT_LANGUAGE", "PrShLoClLaD");

        /// <summary>
        /// Every translation ID in this run of client-language values is the string PrShLoClLa
        /// followed by the field's final suffix, with only its first letter upper-case. For
        /// example, TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_KK gives "PrShLoClLaKk", and the _AUTO entry
        /// gives "PrShLoClLaAuto". The class does not derive these values, so a new entry must
        /// write its translation ID out in full.
        /// </summary>
        public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_AUTO = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_AUTO", "PrShLoClLaAuto");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_AR = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_AR", "PrShLoClLaAr");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_BG = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_BG", "PrShLoClLaBg");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_CA = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_CA", "PrShLoClLaCa");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_CS = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_CS", "PrShLoClLaCs");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_DA = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_DA", "PrShLoClLaDa");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_DE = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_DE", "PrShLoClLaDe");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_EL = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_EL", "PrShLoClLaEl");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_EN = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_EN", "PrShLoClLaEn");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_ES = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_ES", "PrShLoClLaEs");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_ET = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_ET", "PrShLoClLaEt");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_FI = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_FI", "PrShLoClLaFi");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_FR = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_FR", "PrShLoClLaFr");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_HE = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_HE", "PrShLoClLaHe");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_HI = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_HI", "PrShLoClLaHi");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_HR = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_HR", "PrShLoClLaHr");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_HU = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_HU", "PrShLoClLaHu");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_IT = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_IT", "PrShLoClLaIt");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_JA = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_JA", "PrShLoClLaJa");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_KO = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_KO", "PrShLoClLaKo");
		/// <summary>
		/// KK is declared after KO, which breaks the alphabetical order of the suffixes; order has
		/// no effect on lookups.
		/// </summary>
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_KK = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_KK", "PrShLoClLaKk");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_LT = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_LT", "PrShLoClLaLt");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_LV = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_LV", "PrShLoClLaLv");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_NL = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_NL", "PrShLoClLaNl");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_NO = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_NO", "PrShLoClLaNo");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_PL = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_PL", "PrShLoClLaPl");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_PT = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_PT", "PrShLoClLaPt");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_RO = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_RO", "PrShLoClLaRo");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_RU = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_RU", "PrShLoClLaRu");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_SH = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_SH", "PrShLoClLaSh");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_SK = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_SK", "PrShLoClLaSk");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_SL = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_SL", "PrShLoClLaSl");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_SV = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_SV", "PrShLoClLaSv");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_TH = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_TH", "PrShLoClLaTh");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_TR = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_TR", "PrShLoClLaTr");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_UK = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_UK", "PrShLoClLaUk");
		public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_ZH = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_ZH", "PrShLoClLaZh");
        /// <summary>
        /// ZF and VI follow ZH instead of taking their alphabetical places; they are registered
        /// last among the languages.
        /// </summary>
        public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_ZF = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_ZF", "PrShLoClLaZf");
        public static NwbcTextID TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_VI = new NwbcTextID("TXT_NWBC_PV_SHELL_CLIENT_LANGUAGE_VI", "PrShLoClLaVi");

		public static NwbcTextID TXT_NWBC_PROPERTY_ADMIN_CONFIG_FILE_PATH = new NwbcTextID("TXT_NWBC_PROPERTY_ADMIN_CONFIG_FILE_PATH", "PrShLoAdmConf");
        public static NwbcTextID TXT_NWBC_PD_ADMIN_CONFIG_FILE_PATH = new NwbcTextID("TXT_NWBC_PD_ADMIN_CONFIG_FILE_PATH", "PrShLoAdmConfD");

		public static NwbcTextID TXT_NWBC_PROPERTY_USER_CONFIG_FILE_PATH = new NwbcTextID("TXT_NWBC_PROPERTY_USER_CONFIG_FILE_PATH", "PrShLoUserConf");
		public static NwbcTextID TXT_NWBC_PD_USER_CONFIG_FILE_PATH = new NwbcTextID("TXT_NWBC_PD_USER_CONFIG_FILE_PATH", "PrShLoUserConfD");

		public static NwbcTextID TXT_NWBC_PROPERTY_CONFIG_FILE_PATH = new NwbcTextID("TXT_NWBC_PROPERTY_CONFIG_FILE_PATH", "PrShLoConfPath");
		public static NwbcTextID TXT_NWBC_PD_CONFIG_FILE_PATH = new NwbcTextID("TXT_NWBC_PD_CONFIG_FILE_PATH", "PrShLoConfPathD");

        public static NwbcTextID TXT_NWBC_PROPERTY_BROWSER_MAPPINGS_FILE_PATH = new NwbcTextID("TXT_NWBC_PROPERTY_BROWSER_MAPPINGS_FILE_PATH", "PrShLoBrowsMapp");

		public static NwbcTextID TXT_NWBC_PROPERTY_USE_CLIENT_LANGUAGE_ON_LOGON_SCREEN = new NwbcTextID("TXT_NWBC_PROPERTY_USE_CLIENT_LANGUAGE_ON_LOGON_SCREEN", "PrShLoCl");
		public static NwbcTextID TXT_NWBC_PD_USE_CLIENT_LANGUAGE_ON_LOGON_SCREEN = new NwbcTextID("TXT_NWBC_PD_USE_CLIENT_LANGUAGE_ON_LOGON_SCREEN", "PrShLoClD");

        public static NwbcTextID TXT_NWBC_PROPERTY_USE_USER_NAME_ON_LOGON_SCREEN = new NwbcTextID("TXT_NWBC_PROPERTY_USE_USER_NAME_ON_LOGON_SCREEN", "PrShLoUn");
        public static NwbcTextID TXT_NWBC_PD_USE_USER_NAME_ON_LOGON_SCREEN = new NwbcTextID("TXT_NWBC_PD_USE_USER_NAME_ON_LOGON_SCREEN", "PrShLoUnD");

		public static NwbcTextID TXT_NWBC_PROPERTY_SHELL_WINDOW_DECORATION = new NwbcTextID("TXT_NWBC_PROPERTY_SHELL_WINDOW_DECORATION", "PrShWD");
		public static NwbcTextID TXT_NWBC_PD_PROPERTY_SHELL_WINDOW_DECORATION = new NwbcTextID("TXT_NWBC_PD_PROPERTY_SHELL_WINDOW_DECORATION", "PrShWDD");

		public static NwbcTextID TXT_NWBC_PROPERTY_RECENTS_SAVING_MODE = new NwbcTextID("TXT_NWBC_PROPERTY_RECENTS_SAVING_MODE", "PrShRM");
        public static NwbcTextID TXT_NWBC_PD_RECENTS_SAVING_MODE = new NwbcTextID("TXT_NWBC_PD_RECENTS_SAVING_MODE", "PrShRMD");
        public static NwbcTextID TXT_NWBC_PV_RECENTS_MODE_REMEMBER = new NwbcTextID("TXT_NWBC_PV_RECENTS_MODE_REMEMBER", "PrShRMRm");
        public static NwbcTextID TXT_NWBC_PV_RECENTS_MODE_NEVER_REMEMBER = new NwbcTextID("TXT_NWBC_PV_RECENTS_MODE_NEVER_REMEMBER", "PrShRMNvRm");
        /// <summary>
        /// The tab before the equals sign is layout only; the key is exactly
        /// "TXT_NWBC_PV_RECENTS_MODE_CLEAR".
        /// </summary>
        public static NwbcTextID TXT_NWBC_PV_RECENTS_MODE_CLEAR	= new NwbcTextID("TXT_NWBC_PV_RECENTS_MODE_CLEAR", "PrShRMClr");

		public static NwbcTextID TXT_NWBC_DP_NOTIFICATION_MODE_OFF = new NwbcTextID("TXT_NWBC_DP_NOTIFICATION_MODE_OFF", "DpNtMdOf");
		public static NwbcTextID TXT_NWBC_DP_NOTIFICATION_MODE_WINDOWS = new NwbcTextID("TXT_NWBC_DP_NOTIFICATION_MODE_WINDOWS", "DpNtMdWs");
		public static NwbcTextID TXT_NWBC_DP_NOTIFICATION_MODE_MESSAGE_WINDOW = new NwbcTextID("TXT_NWBC_DP_NOTIFICATION_MODE_MESSAGE_WINDOW", "DpNtMdMw");

		public static NwbcTextID TXT_NWBC_CON_GUI_TYPE_FALLBACK = new NwbcTextID("TXT_NWBC_CON_GUI_TYPE_FALLBACK", "ConGuiTyFb");
        public static NwbcTextID TXT_NWBC_CON_GUI_TYPE_WINGUI = new NwbcTextID("TXT_NWBC_CON_GUI_TYPE_WINGUI", "ConGuiTyWin");
		public static NwbcTextID TXT_NWBC_CON_GUI_TYPE_WEBGUI = new NwbcTextID("TXT_NWBC_CON_GUI_TYPE_WEBGUI", "ConGuiTyWeb");
		public static NwbcTextID TXT_NWBC_CON_GUI_TYPE_WINGUI_NIPING = new NwbcTextID("TXT_NWBC_CON_GUI_TYPE_WINGUI_NIPING", "ConGuiTyWinNiPng");
        
        // Key and modifier names
        public static NwbcTextID SH_KEY_SHIFT = new NwbcTextID("SH_KEY_SHIFT", "Sh500");
		/// <summary>
		/// The translation IDs in this run go from "Sh500" for SH_KEY_SHIFT to "Sh523" for
		/// SH_KEY_DOWN, one step per field in declaration order. A new entry here would continue
		/// that numbering only if it is written out by hand.
		/// </summary>
		public static NwbcTextID SH_KEY_CONTROL = new NwbcTextID("SH_KEY_CONTROL", "Sh501");
		public static NwbcTextID SH_KEY_CAPSLOCK = new NwbcTextID("SH_KEY_CAPSLOCK", "Sh502");
		public static NwbcTextID SH_KEY_SPACE = new NwbcTextID("SH_KEY_SPACE", "Sh503");
		public static NwbcTextID SH_KEY_ESCAPE = new NwbcTextID("SH_KEY_ESCAPE", "Sh504");
		public static NwbcTextID SH_KEY_ALT = new NwbcTextID("SH_KEY_ALT", "Sh505");
		public static NwbcTextID SH_KEY_ALTGR = new NwbcTextID("SH_KEY_ALTGR", "Sh506");
		public static NwbcTextID SH_KEY_TAB = new NwbcTextID("SH_KEY_TAB", "Sh507");
		public static NwbcTextID SH_KEY_ENTER = new NwbcTextID("SH_KEY_ENTER", "Sh508");
		public static NwbcTextID SH_KEY_PRINT = new NwbcTextID("SH_KEY_PRINT", "Sh509");
		public static NwbcTextID SH_KEY_SCROLLLOCK = new NwbcTextID("SH_KEY_SCROLLLOCK", "Sh510");
		public static NwbcTextID SH_KEY_PAUSE = new NwbcTextID("SH_KEY_PAUSE", "Sh511");
		public static NwbcTextID SH_KEY_INSERT = new NwbcTextID("SH_KEY_INSERT", "Sh512");
		public static NwbcTextID SH_KEY_HOME = new NwbcTextID("SH_KEY_HOME", "Sh513");
		public static NwbcTextID SH_KEY_END = new NwbcTextID("SH_KEY_END", "Sh514");
		public static NwbcTextID SH_KEY_PAGEUP = new NwbcTextID("SH_KEY_PAGEUP", "Sh515");
		public static NwbcTextID SH_KEY_PAGEDOWN = new NwbcTextID("SH_KEY_PAGEDOWN", "Sh516");
		public static NwbcTextID SH_KEY_NUMLOCK = new NwbcTextID("SH_KEY_NUMLOCK", "Sh517");
		public static NwbcTextID SH_KEY_BACKSPACE = new NwbcTextID("SH_KEY_BACKSPACE", "Sh518");
		public static NwbcTextID SH_KEY_DELETE = new NwbcTextID("SH_KEY_DELETE", "Sh519");
		public static NwbcTextID SH_KEY_RIGHT = new NwbcTextID("SH_KEY_RIGHT", "Sh520");
		public static NwbcTextID SH_KEY_LEFT = new NwbcTextID("SH_KEY_LEFT", "Sh521");
		public static NwbcTextID SH_KEY_UP = new NwbcTextID("SH_KEY_UP", "Sh522");
		public static NwbcTextID SH_KEY_DOWN = new NwbcTextID("SH_KEY_DOWN", "Sh523");

        //
        // Texts for the certificate error page (IE/Chromium control holders only)
        //
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_COMMON_NAME_INVALID = new NwbcTextID("TXT_NWBC_CERT_ISSUE_COMMON_NAME_INVALID", "CtIsFlg01");
        /// <summary>
        /// "CtIsFlg01" to "CtIsFlg16" follow declaration order without gaps. "CtIsFlg17" is
        /// declared at the very end of the region, after the ShX block.
        /// </summary>
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_DATE_INVALID = new NwbcTextID("TXT_NWBC_CERT_ISSUE_DATE_INVALID", "CtIsFlg02");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_AUTHORITY_INVALID = new NwbcTextID("TXT_NWBC_CERT_ISSUE_AUTHORITY_INVALID", "CtIsFlg03");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_NO_REVOCATION_MECHANISM = new NwbcTextID("TXT_NWBC_CERT_ISSUE_NO_REVOCATION_MECHANISM", "CtIsFlg04");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_UNABLE_TO_CHECK_REVOCATION = new NwbcTextID("TXT_NWBC_CERT_ISSUE_UNABLE_TO_CHECK_REVOCATION", "CtIsFlg05");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_REVOKED = new NwbcTextID("TXT_NWBC_CERT_ISSUE_REVOKED", "CtIsFlg06");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_INVALID = new NwbcTextID("TXT_NWBC_CERT_ISSUE_INVALID", "CtIsFlg07");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_WEAK_SIGNATURE_ALGORITHM = new NwbcTextID("TXT_NWBC_CERT_ISSUE_WEAK_SIGNATURE_ALGORITHM", "CtIsFlg08");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_NON_UNIQUE_NAME = new NwbcTextID("TXT_NWBC_CERT_ISSUE_NON_UNIQUE_NAME", "CtIsFlg09");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_WEAK_KEY = new NwbcTextID("TXT_NWBC_CERT_ISSUE_WEAK_KEY", "CtIsFlg10");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_PINNED_KEY_MISSING = new NwbcTextID("TXT_NWBC_CERT_ISSUE_PINNED_KEY_MISSING", "CtIsFlg11");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_NAME_CONSTRAINT_VIOLATION = new NwbcTextID("TXT_NWBC_CERT_ISSUE_NAME_CONSTRAINT_VIOLATION", "CtIsFlg12");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_VALIDITY_TOO_LONG = new NwbcTextID("TXT_NWBC_CERT_ISSUE_VALIDITY_TOO_LONG", "CtIsFlg13");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_IS_EV = new NwbcTextID("TXT_NWBC_CERT_ISSUE_IS_EV", "CtIsFlg14");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_REV_CHECKING_ENABLED = new NwbcTextID("TXT_NWBC_CERT_ISSUE_REV_CHECKING_ENABLED", "CtIsFlg15");
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_SHA1_SIGNATURE_PRESENT = new NwbcTextID("TXT_NWBC_CERT_ISSUE_SHA1_SIGNATURE_PRESENT", "CtIsFlg16");
        // Texts of the shell (history page, browser extensions, import, Joule).
        public static NwbcTextID SH_COMMAND_TOGGLE_NAVI2 = new NwbcTextID("SH_COMMAND_TOGGLE_NAVI2", "ShX01");
        /// <summary>
        /// "ShX01" to "ShX63" follow declaration order without gaps; the class relies on no part of
        /// this sequence.
        /// </summary>
        public static NwbcTextID SH_CONFIRM_DELETE_CONVERSATION_QUESTION = new NwbcTextID("SH_CONFIRM_DELETE_CONVERSATION_QUESTION", "ShX02");
        public static NwbcTextID SH_CONFIRM_DELETE_CONVERSATION_TITLE = new NwbcTextID("SH_CONFIRM_DELETE_CONVERSATION_TITLE", "ShX03");
        public static NwbcTextID SH_DEBUG = new NwbcTextID("SH_DEBUG", "ShX04");
        public static NwbcTextID SH_DELETE_COMPLETE_HISTORY = new NwbcTextID("SH_DELETE_COMPLETE_HISTORY", "ShX05");
        public static NwbcTextID SH_DELETE_HISTORY_ITEM = new NwbcTextID("SH_DELETE_HISTORY_ITEM", "ShX06");
        public static NwbcTextID SH_DELETE_MULTIPLE_HISTORY_ITEMS = new NwbcTextID("SH_DELETE_MULTIPLE_HISTORY_ITEMS", "ShX07");
        public static NwbcTextID SH_DIR_ACCESS_DENIED = new NwbcTextID("SH_DIR_ACCESS_DENIED", "ShX08");
        public static NwbcTextID SH_EXPORT_INCLUDE_WEB_FAVS = new NwbcTextID("SH_EXPORT_INCLUDE_WEB_FAVS", "ShX09");
        public static NwbcTextID SH_HISTORY_NO_RESULTS_ACC = new NwbcTextID("SH_HISTORY_NO_RESULTS_ACC", "ShX10");
        public static NwbcTextID SH_HISTORY_PATTERN_ALL = new NwbcTextID("SH_HISTORY_PATTERN_ALL", "ShX11");
        public static NwbcTextID SH_HISTORY_PATTERN_ALL_ACC = new NwbcTextID("SH_HISTORY_PATTERN_ALL_ACC", "ShX12");
        public static NwbcTextID SH_HISTORY_PATTERN_ALL_ACC_SEARCH = new NwbcTextID("SH_HISTORY_PATTERN_ALL_ACC_SEARCH", "ShX13");
        public static NwbcTextID SH_HISTORY_PATTERN_LASTWEEK = new NwbcTextID("SH_HISTORY_PATTERN_LASTWEEK", "ShX14");
        public static NwbcTextID SH_HISTORY_PATTERN_LASTWEEK_ACC = new NwbcTextID("SH_HISTORY_PATTERN_LASTWEEK_ACC", "ShX15");
        public static NwbcTextID SH_HISTORY_PATTERN_LASTWEEK_ACC_SEARCH = new NwbcTextID("SH_HISTORY_PATTERN_LASTWEEK_ACC_SEARCH", "ShX16");
        public static NwbcTextID SH_HISTORY_PATTERN_OLDER = new NwbcTextID("SH_HISTORY_PATTERN_OLDER", "ShX17");
        public static NwbcTextID SH_HISTORY_PATTERN_OLDER_ACC = new NwbcTextID("SH_HISTORY_PATTERN_OLDER_ACC", "ShX18");
        public static NwbcTextID SH_HISTORY_PATTERN_OLDER_ACC_SEARCH = new NwbcTextID("SH_HISTORY_PATTERN_OLDER_ACC_SEARCH", "ShX19");
        public static NwbcTextID SH_HISTORY_PATTERN_TODAY = new NwbcTextID("SH_HISTORY_PATTERN_TODAY", "ShX20");
        public static NwbcTextID SH_HISTORY_PATTERN_TODAY_ACC = new NwbcTextID("SH_HISTORY_PATTERN_TODAY_ACC", "ShX21");
        public static NwbcTextID SH_HISTORY_PATTERN_TODAY_ACC_SEARCH = new NwbcTextID("SH_HISTORY_PATTERN_TODAY_ACC_SEARCH", "ShX22");
        public static NwbcTextID SH_HISTORY_PATTERN_YESTERDAY = new NwbcTextID("SH_HISTORY_PATTERN_YESTERDAY", "ShX23");
        public static NwbcTextID SH_HISTORY_PATTERN_YESTERDAY_ACC = new NwbcTextID("SH_HISTORY_PATTERN_YESTERDAY_ACC", "ShX24");
        public static NwbcTextID SH_HISTORY_PATTERN_YESTERDAY_ACC_SEARCH = new NwbcTextID("SH_HISTORY_PATTERN_YESTERDAY_ACC_SEARCH", "ShX25");
        public static NwbcTextID SH_HISTORY_RESULTS = new NwbcTextID("SH_HISTORY_RESULTS", "ShX26");
        public static NwbcTextID SH_HISTORY_SEARCH = new NwbcTextID("SH_HISTORY_SEARCH", "ShX27");
        public static NwbcTextID SH_HISTORY_SEARCH_RESULTS = new NwbcTextID("SH_HISTORY_SEARCH_RESULTS", "ShX28");
        public static NwbcTextID SH_HISTORY_TIME_INTERVAL = new NwbcTextID("SH_HISTORY_TIME_INTERVAL", "ShX29");
        public static NwbcTextID SH_HISTORY_TITLE = new NwbcTextID("SH_HISTORY_TITLE", "ShX30");
        public static NwbcTextID SH_HISTORY_TITLE_HISTORY_ACC = new NwbcTextID("SH_HISTORY_TITLE_HISTORY_ACC", "ShX31");
        public static NwbcTextID SH_HISTORY_TITLE_SEARCH_ACC = new NwbcTextID("SH_HISTORY_TITLE_SEARCH_ACC", "ShX32");
        public static NwbcTextID SH_HISTORY_TR_ITEM = new NwbcTextID("SH_HISTORY_TR_ITEM", "ShX33");
        public static NwbcTextID SH_HISTORY_TR_ITEM_SID_CLT = new NwbcTextID("SH_HISTORY_TR_ITEM_SID_CLT", "ShX34");
        public static NwbcTextID SH_IMPORT_FOLDER = new NwbcTextID("SH_IMPORT_FOLDER", "ShX35");
        public static NwbcTextID SH_IMPORT_FOLDER_DEFAULT = new NwbcTextID("SH_IMPORT_FOLDER_DEFAULT", "ShX36");
        public static NwbcTextID SH_IMPORT_INVALID_ARCHIVE = new NwbcTextID("SH_IMPORT_INVALID_ARCHIVE", "ShX37");
        public static NwbcTextID SH_IMPORT_INVALID_USER = new NwbcTextID("SH_IMPORT_INVALID_USER", "ShX38");
        public static NwbcTextID SH_IMPORT_SOURCE = new NwbcTextID("SH_IMPORT_SOURCE", "ShX39");
        public static NwbcTextID SH_IMPORT_SOURCE_HINT = new NwbcTextID("SH_IMPORT_SOURCE_HINT", "ShX40");
        public static NwbcTextID SH_IMPORT_USER = new NwbcTextID("SH_IMPORT_USER", "ShX41");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_COMPUTE_HASH = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_COMPUTE_HASH", "ShX42");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_COMPUTE_HASH_MESSAGE = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_COMPUTE_HASH_MESSAGE", "ShX43");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_COMPUTE_HASH_TITLE = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_COMPUTE_HASH_TITLE", "ShX44");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_ENABLED = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_ENABLED", "ShX45");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_IMPORT_INSTRUCTIONS = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_IMPORT_INSTRUCTIONS", "ShX46");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_IMPORT_TAB_TITLE = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_IMPORT_TAB_TITLE", "ShX47");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_INSTALL = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_INSTALL", "ShX48");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_INSTALLED_TAB_TITLE = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_INSTALLED_TAB_TITLE", "ShX49");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_IN_TOOLBAR = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_IN_TOOLBAR", "ShX50");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_REFRESH_IMPORTABLE_LIST = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_REFRESH_IMPORTABLE_LIST", "ShX51");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_REMOVE = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_REMOVE", "ShX52");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_SETTINGS = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_SETTINGS", "ShX53");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_TITLE = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_TITLE", "ShX54");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_UPDATE = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_UPDATE", "ShX55");
        public static NwbcTextID SH_MANAGE_EDGE_EXTENSIONS_VERSION = new NwbcTextID("SH_MANAGE_EDGE_EXTENSIONS_VERSION", "ShX56");
        /// <summary>
        /// Get needs the code ID "SH_MARK_GOUP_FOR_DELETION" exactly as spelled here.
        /// </summary>
        public static NwbcTextID SH_MARK_GOUP_FOR_DELETION = new NwbcTextID("SH_MARK_GOUP_FOR_DELETION", "ShX57");
        public static NwbcTextID SH_MARK_ITEM_FOR_DELETION = new NwbcTextID("SH_MARK_ITEM_FOR_DELETION", "ShX58");
        public static NwbcTextID SH_NAVIGATE_HISTORY_ITEM = new NwbcTextID("SH_NAVIGATE_HISTORY_ITEM", "ShX59");
        /// <summary>
        /// A separate key from SH_RENAME, which holds "Sh6i"; Get("SH_RENAME") never returns this
        /// instance.
        /// </summary>
        public static NwbcTextID SH_RENAME2 = new NwbcTextID("SH_RENAME2", "ShX60");
        public static NwbcTextID SH_SHELL_BACK_BUTTON = new NwbcTextID("SH_SHELL_BACK_BUTTON", "ShX61");
        public static NwbcTextID SH_USE_WINDOWS_THEME = new NwbcTextID("SH_USE_WINDOWS_THEME", "ShX62");
        public static NwbcTextID SH_VIEW_CONVERSATION_OPT = new NwbcTextID("SH_VIEW_CONVERSATION_OPT", "ShX63");
        /// <summary>
        /// The last field, so its initializer runs last and its constructor call is the final write
        /// into AllInstances during type initialization. Its translation ID continues the CtIsFlg
        /// numbering at 17 even though it sits after the ShX block. Placement matters only if its
        /// code ID duplicated an earlier one, in which case this entry would win.
        /// </summary>
        public static NwbcTextID TXT_NWBC_CERT_ISSUE_CT_COMPLIANCE_FAILED = new NwbcTextID("TXT_NWBC_CERT_ISSUE_CT_COMPLIANCE_FAILED", "CtIsFlg17");
        #endregion
    }
}
