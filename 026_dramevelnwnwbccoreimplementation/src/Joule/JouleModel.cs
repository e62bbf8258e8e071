/*
 * View model for the conversation panel. It holds the URL, the node, and the conversation title
 * and id, and raises property-changed notifications for bindings. An empty title falls back to the
 * node's display name, and the conversation counts as editable only when an id is set and the
 * title differs from that initial name. Leaving title edit mode with a changed title asks the
 * window's container to rename the conversation. A static dictionary maps each model to its canvas
 * container, with a per-model counter deciding when the entry is removed.
 */
using System;
using System.Collections.Generic;
using dramevel.nw.nwbc.browser.external;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.model.api;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.model.api.windowexternal.implementation;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.nwbcruntime.session;
using dramevel.nw.nwbc.nwbcruntime.windowexternal;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.Joule
{
    public class JouleModel : DataModel
    {
        private string _joulelUrl = string.Empty;
        private Node _joulelNode;
        private string _conversationTitle;
        private string _conversationId;
        /// <summary>
        /// Set only by the Node constructor; stays null for a model built with the parameterless
        /// constructor.
        /// </summary>
        private readonly String _inititialTitle;
        private bool _isTitleInEditMode;
        /// <summary>
        /// Snapshot of the title taken when edit mode starts, used to detect a change when edit
        /// mode ends.
        /// </summary>
        private string titleBeforeEdit = "";

        public string JouleUrl
        {
            get
            {
                return _joulelUrl;
            }
            set
            {
                // Notifies only on a real change.
                if (value != _joulelUrl)
                {
                    _joulelUrl = value;
                    SendPropertyChanged("JouleUrl");
                }
            }
        }

        public string ConversationTitle
        {
            get
            {
                return _conversationTitle;
            }
            set
            {
                // A value that fails IsSet resets the title to the initial display name instead of
                // storing it.
                if (value.IsSet())
                {
                    _conversationTitle = value;
                }
                else
                {
                    _conversationTitle = _inititialTitle;
                }
                // The editable title and the editability flag both derive from this field, so all
                // three are notified.
                SendPropertyChanged("ConversationTitle");
                SendPropertyChanged("EditableConversationTitle");
                SendPropertyChanged("IsConversationEditable");
            }
        }

        /// <summary>
        /// Writes the same backing field as ConversationTitle, with the same fallback, but notifies
        /// only EditableConversationTitle.
        /// </summary>
        public string EditableConversationTitle
        {
            get
            {
                return ConversationTitle;
            }
            set
            {
                if (value.IsSet())
                {
                    _conversationTitle = value;
                }
                else
                {
                    _conversationTitle = _inititialTitle;
                }
                SendPropertyChanged("EditableConversationTitle");
            }
        }

        public JouleModel()
        {
        }

        public JouleModel(Node jouleNavNode)
        {
            _joulelNode = jouleNavNode;
            _joulelUrl = jouleNavNode.Url;
            _conversationTitle = jouleNavNode.DisplayName;
            _inititialTitle = jouleNavNode.DisplayName;
        }

        public Node JouleNode
        {
            get
            {
                return _joulelNode;
            }
        }

        internal static void CacheJouleContainer(JouleModel jouleModel, JouleCanvasContainer jouleCanvasContainer)
        {
            // The counter rises on every call, including replacements, so each cache call needs a
            // matching remove.
            jouleModel.CacheCounter++;
            if (_containersForJouleModels.ContainsKey(jouleModel))
            {
                _containersForJouleModels[jouleModel] = jouleCanvasContainer;
            }
            else
            {
                _containersForJouleModels.Add(jouleModel, jouleCanvasContainer);
            }
        }

        internal static JouleCanvasContainer GetCachedJouleCanvasContainer(JouleModel jouleModel)
        {
            if (_containersForJouleModels.ContainsKey(jouleModel))
            {
                return _containersForJouleModels[jouleModel];
            }
            return null;
        }

        internal static void RemoveCachedJouleCanvasContainer(JouleModel jouleModel)
        {
            jouleModel.CacheCounter--;
            // Example: cached by the constructor and again by the Model setter gives a counter of
            // 2; the entry goes only at the second remove.
            if (jouleModel.CacheCounter == 0 && _containersForJouleModels.ContainsKey(jouleModel))
            {
                _containersForJouleModels.Remove(jouleModel);
            }
        }

        internal int CacheCounter { get; set; }

        /// <summary>
        /// Static map shared by all models; a model stays referenced here until its counter reaches
        /// zero.
        /// </summary>
        private static readonly Dictionary<JouleModel, JouleCanvasContainer> _containersForJouleModels = new Dictionary<JouleModel, JouleCanvasContainer>();

        public string ConversationId
        {
            get
            {
                return _conversationId;
            }
            set
            {
                _conversationId = value;
                SendPropertyChanged("ConversationId");
                SendPropertyChanged("IsConversationEditable");
            }
        }

        public bool IsConversationEditable
        {
            get
            {
                // Example: with an id set but the title still equal to the node's display name,
                // the result is false.
                if (_conversationId.IsSet() && _conversationTitle != _inititialTitle)
                {
                    return true;
                }
                return false;
            }
        }

        public bool IsTitleInEditMode
        {
            get => _isTitleInEditMode;
            set
            {
                _isTitleInEditMode = value;
                SendPropertyChanged("IsTitleInEditMode");
                if (_isTitleInEditMode)
                {
                    // Snapshot taken on entering edit mode.
                    titleBeforeEdit = EditableConversationTitle;
                }
                // Leaving edit mode with an unchanged title does nothing.
                if (_isTitleInEditMode == false && EditableConversationTitle != titleBeforeEdit)
                {
                    // Finds the window for this model and sends it the current title and id.
                    var wnd = JouleWindow.GetJouleWindow(this);
                    wnd.JouleContainer.RenameConversation(_conversationTitle, _conversationId);
                    // Refreshing the snapshot stops a repeated false assignment from renaming a
                    // second time.
                    titleBeforeEdit = EditableConversationTitle;
                }
            }
        }
    }
}
