/*
 * Adapts an MSHTML document to IWebDebugTools. The caller assigns NativeDocument, which is kept
 * only when the object answers a QueryInterface for IHTMLDocument2. Document wraps it lazily in an
 * IeHtmlDocument and forwards that wrapper's property changes with a "Document." prefix. The
 * wrapper is not replaced when NativeDocument changes. InvalidateDocument must be called to drop
 * it, and the next read of Document rebuilds it from the current native document.
 */
namespace dramevel.nw.nwbc.browser.ie.util
{
    using mshtml;
    using System;
    using System.ComponentModel;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    internal class IeWebDebugTools : IWebDebugTools
    {
        private IWebBrowserCtrl _browserCtrl;
        private IHtmlDocument _document;
        private IHTMLDocument2 _nativeDocument;

        public IeWebDebugTools(IWebBrowserCtrl browserCtrl)
        {
            _browserCtrl = browserCtrl;
        }

        /// <summary>
        /// Without a wrapper, reads return false and writes are discarded. The change notification
        /// is raised in either case.
        /// </summary>
        public bool SyncSelectedElement
        {
            get
            {
                if(_document == null)
                {
                    return false;
                }

                return this.Document.SyncSelectedElement;
            }
            set
            {
                if (_document != null)
                {
                    this.Document.SyncSelectedElement = value;
                }
                OnPropertyChanged("SyncSelectedElement");
            }
        }

        public IHtmlDocument Document
        {
            get
            {
                if (_document == null && _nativeDocument != null)
                {
                    try
                    {
                        // If construction throws, the error is swallowed, Document returns null,
                        // and the next read tries again.
                        _document = new IeHtmlDocument(_nativeDocument, _browserCtrl);
                        _document.PropertyChanged += OnDocumentPropertyChanged;
                    }
                    catch
                    {
                        // allow construction to fail
                    }
                }
                return _document;
            }
        }

        public object NativeDocument
        {
            set
            {
                // Assigning the same reference does nothing. An object that is not an
                // IHTMLDocument2 clears the native document, but a wrapper that already exists
                // stays.
                if (value != _nativeDocument)
                {
                    if (ComObjectImplementsInterface(value, typeof(IHTMLDocument2)))
                    {
                        _nativeDocument = (IHTMLDocument2)value;
                    }
                    else
                    {
                        _nativeDocument = null;
                    }
                }
            }
        }

        /// <summary>
        /// Compares if the comObject is of the expectedInterface.
        /// </summary>
        /// <param name="comObject">The COM object to be compared.</param>
        /// <param name="expectedInterface">Expected interface, e.g.: IHTMLDocument2</param>
        /// <returns></returns>
        private bool ComObjectImplementsInterface(object comObject, Type expectedInterface)
        {
            // The IID comes from the Guid of the interface type. Null, non-COM objects and
            // non-interface types return false before any pointer is taken.
            Guid iid = expectedInterface.GUID;

            if (comObject == null || !Marshal.IsComObject(comObject) || !expectedInterface.IsInterface)
            {
                return false;
            }

            IntPtr iunk = Marshal.GetIUnknownForObject(comObject);
            IntPtr ptrInterface;
            // Both the IUnknown and any interface pointer that QueryInterface returns carry a
            // reference, so each is released. Only the non-zero result is used.
            Marshal.QueryInterface(iunk, ref iid, out ptrInterface);
            Marshal.Release(iunk);

            if (ptrInterface != IntPtr.Zero)
            {
                Marshal.Release(ptrInterface);
                return true;
            }
            else
            {
                return false;
            }
        }

        public void InvalidateDocument()
        {
            // Sync is switched off while the wrapper still exists, so the document receives the
            // setting before it is unsubscribed and disposed.
            this.SyncSelectedElement = false;
            if (_document != null)
            {
                _document.PropertyChanged -= OnDocumentPropertyChanged;
                _document.Dispose();
            }
            _document = null;
            OnPropertyChanged("Document");
        }
        public event PropertyChangedEventHandler PropertyChanged;

        public event Action Disposed;

        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        private void OnDocumentPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // For example, a wrapper change to "SelectedElement" is raised as
            // "Document.SelectedElement".
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Document." + e.PropertyName));
        }

        /// <summary>
        /// Reads a property by late-bound reflection. It returns the value only if that value is a
        /// string and not DBNull. Any exception or other result gives "".
        /// </summary>
        internal static string GetDynamicPropertyValue(string propertyName, object targetObject)
        {
            try
            {
                // Avoid using dynamic because with the dynamic keyword reflection is to slow down.
                var value = targetObject.GetType().InvokeMember(propertyName, System.Reflection.BindingFlags.GetProperty, null, targetObject, null);
                if (!System.DBNull.Value.Equals(value) && value is string)
                {
                    return (string)value;
                }
            }
            catch { }

            return "";
        }

        /// <summary>
        /// Reading Document here can build a wrapper just to dispose it when a native document is
        /// set but none was created yet. Disposed is raised afterwards.
        /// </summary>
        public void Dispose()
        {
            ((IDisposable)this.Document)?.Dispose();
            Disposed?.Invoke();
        }
    }
}
