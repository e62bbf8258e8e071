/*
 * Wraps a native IE document for the web debug tools. RootElement builds a tree of IeHtmlElement
 * wrappers from the body on first read and caches it. SelectedElement and SyncSelectedElement
 * together move the Highlighted mark with the selection while sync is on. Script errors come in
 * through OnScriptError and are appended to ScriptErrors. Each change raises PropertyChanged with
 * the property's name, and Dispose turns sync off before it drops the tree and the native
 * document.
 */
namespace dramevel.nw.nwbc.browser.ie.util
{
    using mshtml;
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Runtime.CompilerServices;

    /// <summary>
    /// The IE document as the web debug tools show it: the element tree from the body down (built on first use), the
    /// selected element, marked in the page while SyncSelectedElement is on, and the page's script errors.
    /// </summary>
    internal class IeHtmlDocument : IHtmlDocument
    {
        private IHTMLDocument2 _nativeDocument;
        private readonly IWebBrowserCtrl _browserCtrl;
        private IeHtmlElement _rootElement;
        private IHtmlElement _selectedElement;
        private bool _syncSelectedElement;

        public IeHtmlDocument(IHTMLDocument2 nativeDocument, IWebBrowserCtrl browserCtrl)
        {
            _nativeDocument = nativeDocument;
            _browserCtrl = browserCtrl;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Falls back to the browser control's url when the document has been let go (after
        /// Dispose) or has no url.
        /// </summary>
        public string LocationUrl => _nativeDocument?.url ?? _browserCtrl?.LocationUrl;

        /// <summary>The script errors the page raised, each as "name=value, ..." text.</summary>
        public List<string> ScriptErrors { get; } = new List<string>();

        public IHtmlElement RootElement
        {
            get
            {
                // The tree is built once. While the body is still null the tree stays unbuilt, so
                // a later read tries again; after Dispose the document is null and the result is
                // null.
                if (_rootElement == null && _nativeDocument?.body != null)
                {
                    _rootElement = CreateElement(_nativeDocument.body, null);
                }
                return _rootElement;
            }
        }

        /// <summary>
        /// Walks the tree depth first, recursing once per level of nesting in the page. Each child
        /// that is an IHTMLElement gets its own wrapper pointing back to this parent, and all other
        /// children are skipped.
        /// </summary>
        private IeHtmlElement CreateElement(IHTMLElement nativeElement, IeHtmlElement parent)
        {
            var element = new IeHtmlElement(nativeElement, this) { ParentElement = parent };
            if (nativeElement.children is IEnumerable children)
            {
                foreach (var child in children)
                {
                    if (child is IHTMLElement nativeChild)
                    {
                        element.Children.Add(CreateElement(nativeChild, element));
                    }
                }
            }
            return element;
        }

        public IHtmlElement SelectedElement
        {
            get => _selectedElement;
            set
            {
                if (_selectedElement == value)
                {
                    return;
                }
                // The old element carries a mark only while syncing, so only then is the mark
                // taken off before the switch.
                if (_syncSelectedElement && _selectedElement != null)
                {
                    _selectedElement.Highlighted = false;
                }
                _selectedElement = value;
                if (_syncSelectedElement && _selectedElement != null)
                {
                    _selectedElement.Highlighted = true;
                }
                OnPropertyChanged();
            }
        }

        public bool SyncSelectedElement
        {
            get => _syncSelectedElement;
            set
            {
                if (_syncSelectedElement == value)
                {
                    return;
                }
                _syncSelectedElement = value;
                // Turning sync on marks the current selection and turning it off unmarks it; from
                // then on the SelectedElement setter keeps the mark in step.
                if (_selectedElement != null)
                {
                    _selectedElement.Highlighted = value;
                }
                OnPropertyChanged();
            }
        }

        internal void OnScriptError(object sender, AxBrowserUtil.INativeBrowserEvents_OnScriptErrorEvent ev)
        {
            // The native event's detail array is formatted as "name=value, ..." text before it is
            // stored.
            OnScriptError(new ScriptErrorMessage(ev.pVal).ToString());
        }

        public void OnScriptError(string errorMessage)
        {
            ScriptErrors.Add(errorMessage);
            // ScriptErrors is the same list instance every time, so the name is passed explicitly
            // and listeners know to read it again.
            OnPropertyChanged(nameof(ScriptErrors));
        }

        private void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>Takes the mark off the selected element and lets go of the page.</summary>
        public void Dispose()
        {
            // Goes through the setter, so the selected element's mark is cleared and listeners are
            // told before the tree is dropped.
            SyncSelectedElement = false;
            _rootElement = null;
            _nativeDocument = null;
        }
    }
}
